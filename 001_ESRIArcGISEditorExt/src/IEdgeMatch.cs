/*
 * Declares an IUnknown-based COM interface that Init sets up with source and destination feature
 * classes, a tolerance, a field map and matching options, and that FindControlPoints then searches
 * within an envelope.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.EditorExt
{
	#region IEdgeMatch Interface
	[ 
		ComImport,
		Guid("81B9E3BE-FC7B-465E-8507-A6E810513A83"),
		InterfaceType( ComInterfaceType.InterfaceIsIUnknown ),
		TypeLibType( TypeLibTypeFlags.FOleAutomation )
	] 
	public interface IEdgeMatch
	{
        void Init([In, MarshalAs(UnmanagedType.Interface)] IFeatureClass src, [In, MarshalAs(UnmanagedType.Interface)] IFeatureClass dest, [In] double tolerance, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Editor.IFieldMap FieldMap, [In] esriGeometryHitPartType hitType, [In] bool OneLinkPerToPoint);
        /// <summary>
        /// Returns the from points and the to points as two separate geometry enumerations through
        /// out parameters, limited by the given extent.
        /// </summary>
        void FindControlPoints([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IEnvelope extent, [MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.Geometry.IEnumGeometry fromPoints, [MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.Geometry.IEnumGeometry toPoints);
	}
	#endregion


}
