/*
 * Exposes a native COM piecewise transformation to managed code, with every member an extern
 * InternalCall stub, so the runtime forwards each call to the COM object and no logic runs in C#.
 * A caller defines the transformation from from/to displacement points, optionally with identity
 * links and an extent. It then applies it to features read from a cursor, to one geometry, or to a
 * graphic element. The public methods answer calls made on the class and through any listed
 * interface not implemented explicitly. The ITransformationMethod members below are reachable only
 * through that interface.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	/// <summary>
	/// ComImport with this Guid makes new create the COM class registered under it, and
	/// ClassInterfaceType.None means no class interface is generated, so COM clients reach the
	/// object only through the listed interfaces.
	/// </summary>
	[ComImport]
	[Guid("8237688B-CFB8-43E7-993D-8BEAE8E6B917")]
	[ClassInterface(ClassInterfaceType.None)]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class PiecewiseTransformationMethodClass : PiecewiseTransformationMethod, ITransformationMethodGEN, ITransformationMethod, IPiecewiseTransformationMethod
	{
		/// <summary>
		/// Overload taking whole managed arrays of from and to points, both passed by ref; the
		/// overload further down takes a count and a single point reference instead.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void DefineFromControlPoints(ref ESRI.ArcGIS.Geometry.IPoint[] fromDisplacementPoints, ref ESRI.ArcGIS.Geometry.IPoint[] toDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnumGeometry identifyLinks, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnvelope extent);

		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Transform([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IFeatureCursor featureCursor, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.ITrackCancel trackCancel);

		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void TransformShape([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IGeometry geometry);

		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void TransformElement([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.IElement element);

		/// <summary>
		/// Name, MinNumDisplacementPoints and SupportsIdentityLinks are read-only explicit
		/// implementations, so managed code must cast to ITransformationMethod to read them.
		/// </summary>
		extern string ITransformationMethod.Name
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		extern int ITransformationMethod.MinNumDisplacementPoints
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		extern bool ITransformationMethod.SupportsIdentityLinks
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		/// <summary>
		/// Count-based overload: numDisplacementPoints travels with one IPoint passed by reference
		/// for each side rather than with arrays.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void DefineFromControlPoints(int numDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ref ESRI.ArcGIS.Geometry.IPoint fromDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ref ESRI.ArcGIS.Geometry.IPoint toDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnumGeometry identifyLinks, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnvelope extent);

		/// <summary>
		/// These explicit stubs share their signatures with the public Transform, TransformShape
		/// and TransformElement above but are separate entry points, bound only to calls made
		/// through ITransformationMethod.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void ITransformationMethod.Transform([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IFeatureCursor featureCursor, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.ITrackCancel trackCancel);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void ITransformationMethod.TransformShape([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IGeometry geometry);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void ITransformationMethod.TransformElement([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.IElement element);
	}

}
