/*
 * Wraps a native edge snap transformation as a COM class, so the CLR creates the object from the
 * class GUID and forwards every extern member to it; no logic runs in managed code. A caller
 * defines the transformation from paired from and to displacement points, identity links and an
 * extent. It then applies it with Transform over a feature cursor that an ITrackCancel can stop,
 * or with TransformShape on one geometry or TransformElement on one element. The
 * ITransformationMethod members are implemented explicitly and reach the same native object
 * through that interface.
 */
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	/// <summary>
	/// ComImport with ClassInterfaceType.None means that new EdgeSnapTransformationMethodClass()
	/// activates the registered coclass, and its members are reached only through the listed
	/// interfaces.
	/// </summary>
	[ComImport, Guid("A687E354-0258-48fd-A5D2-1D06400D80A1"), ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class EdgeSnapTransformationMethodClass : IEdgeSnapTransformationMethod, EdgeSnapTransformationMethod, ITransformationMethod, ITransformationMethodGEN
	{
		/// <summary>
		/// Array overload, with both point arrays passed by ref as COM arrays; it and the
		/// count-based overload below both set up the definition that the Transform members then
		/// apply.
		/// </summary>
		[DispId(1342308358), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void DefineFromControlPoints(ref IPoint[] fromDisplacementPoints, ref IPoint[] toDisplacementPoints, [In][MarshalAs(UnmanagedType.Interface)] IEnumGeometry identifyLinks, [In][MarshalAs(UnmanagedType.Interface)] IEnvelope extent);
		[DispId(1342308366), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void Transform([In][MarshalAs(UnmanagedType.Interface)] IFeatureCursor featureCursor, [In][MarshalAs(UnmanagedType.Interface)] ITrackCancel trackCancel);
		[DispId(1342308367), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void TransformShape([In][MarshalAs(UnmanagedType.Interface)] IGeometry geometry);
		[DispId(1342308368), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void TransformElement([In][MarshalAs(UnmanagedType.Interface)] IElement element);
		/// <summary>
		/// The explicit interface properties can be read only after casting to
		/// ITransformationMethod, because they have no public class-level counterpart.
		/// </summary>
		extern string ITransformationMethod.Name
		{
			[DispId(1342308355), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}
		/// <summary>
		/// The minimum count of displacement points that the native method accepts when a
		/// transformation is defined.
		/// </summary>
		extern int ITransformationMethod.MinNumDisplacementPoints
		{
			[DispId(1342308356), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
			get;
		}
		/// <summary>
		/// Tells the caller whether the identifyLinks argument of DefineFromControlPoints is used
		/// by this method.
		/// </summary>
		extern bool ITransformationMethod.SupportsIdentityLinks
		{
			[DispId(1342308357), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
			get;
		}
		/// <summary>
		/// Count-based overload: each point sequence is passed by ref from its first element, with
		/// numDisplacementPoints giving how many points it holds.
		/// </summary>
		[DispId(1342308359), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void DefineFromControlPoints(int numDisplacementPoints, [In][MarshalAs(UnmanagedType.Interface)] ref IPoint fromDisplacementPoints, [In][MarshalAs(UnmanagedType.Interface)] ref IPoint toDisplacementPoints, [In][MarshalAs(UnmanagedType.Interface)] IEnumGeometry identifyLinks, [In][MarshalAs(UnmanagedType.Interface)] IEnvelope extent);
		/// <summary>
		/// These explicit versions share signatures with the public Transform members but carry
		/// their own dispatch ids, so a call through the interface and a call through the class
		/// both land in native code.
		/// </summary>
		[DispId(1610743822), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		extern void ITransformationMethod.Transform([In][MarshalAs(UnmanagedType.Interface)] IFeatureCursor featureCursor, [In][MarshalAs(UnmanagedType.Interface)] ITrackCancel trackCancel);
		[DispId(1610743823), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		extern void ITransformationMethod.TransformShape([In][MarshalAs(UnmanagedType.Interface)] IGeometry geometry);
		[DispId(1610743824), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		extern void ITransformationMethod.TransformElement([In][MarshalAs(UnmanagedType.Interface)] IElement element);
	}
}
