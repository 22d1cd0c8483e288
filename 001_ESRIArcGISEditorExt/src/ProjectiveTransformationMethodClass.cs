/*
 * Exposes a native COM projective transformation to managed code, with every member an extern
 * InternalCall stub forwarded by the runtime to the COM object. A caller defines it from paired
 * from/to displacement points, with optional identity links and extent, and applies it to features
 * from a cursor, a single geometry or a graphic element. It also reports error values for its
 * control points through ITransformationMethodRMSError. Public methods answer calls on the class
 * and on interfaces not implemented explicitly, while the ITransformationMethod members are
 * reachable only through a cast to that interface.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	/// <summary>
	/// ComImport with this Guid lets new create the registered COM class, and with
	/// ClassInterfaceType.None no class interface is generated, so the object is seen only through
	/// the interfaces listed.
	/// </summary>
	[ComImport]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("42696D4B-EF6D-4DF0-9415-BE0E8F1D3F8B")]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class ProjectiveTransformationMethodClass : ProjectiveTransformationMethod, ITransformationMethodGEN, ITransformationMethod, IProjectiveTransformationMethod, ITransformationMethodRMSError
	{
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void DefineFromControlPoints(ref ESRI.ArcGIS.Geometry.IPoint[] fromDisplacementPoints, ref ESRI.ArcGIS.Geometry.IPoint[] toDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnumGeometry identifyLinks, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnvelope extent);

		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Transform([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IFeatureCursor featureCursor, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.ITrackCancel trackCancel);

		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void TransformShape([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IGeometry geometry);

		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void TransformElement([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.IElement element);

		/// <summary>
		/// Read-only explicit properties: Name, MinNumDisplacementPoints and SupportsIdentityLinks
		/// can be read only after casting to ITransformationMethod.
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
		/// Count-based overload: numDisplacementPoints goes with one IPoint reference per side
		/// instead of the managed arrays used by the overload above.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void DefineFromControlPoints(int numDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ref ESRI.ArcGIS.Geometry.IPoint fromDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ref ESRI.ArcGIS.Geometry.IPoint toDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnumGeometry identifyLinks, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnvelope extent);

		/// <summary>
		/// Same signatures as the public transform methods, but these explicit stubs are bound only
		/// to calls made through ITransformationMethod.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void ITransformationMethod.Transform([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IFeatureCursor featureCursor, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.ITrackCancel trackCancel);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void ITransformationMethod.TransformShape([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IGeometry geometry);

		[MethodImpl(MethodImplOptions.InternalCall)]
		extern void ITransformationMethod.TransformElement([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.IElement element);

		/// <summary>
		/// Returns nothing directly: the error for the control point selected by index comes back
		/// through the out parameter.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void GetControlPointError([In] int index, out double toError);

		/// <summary>
		/// A single overall error value is returned through the out parameter rather than as a
		/// return value.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void GetRMSError(out double toError);

	}

}
