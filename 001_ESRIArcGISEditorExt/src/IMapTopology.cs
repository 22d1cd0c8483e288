/*
 * Declares an IUnknown-based COM interface that holds a set of feature classes: they are added and
 * looked up by class, removed one at a time by integer index, or cleared all together.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.EditorExt
{
	#region IMapTopology Interface
	[ 
		ComImport,
		Guid("5D44F8F0-8AF8-4993-AEEE-B17366EF4612"),
		InterfaceType( ComInterfaceType.InterfaceIsIUnknown ),
		TypeLibType( TypeLibTypeFlags.FOleAutomation )
	] 
	public interface IMapTopology
	{
		void RemoveClass( [In]int index );
		void ClearClasses();
        void AddClass([In, MarshalAs(UnmanagedType.Interface)] IFeatureClass fclass);
        int FindClass([In, MarshalAs(UnmanagedType.Interface)] IFeatureClass fclass);
	}
	#endregion
}
