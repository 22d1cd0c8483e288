/*
 * Declares an IUnknown-based COM interface that sets and reads one boolean flow display state for
 * each feature layer.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.EditorExt
{
	#region IFlowLayerState Interface
	[ 
		ComImport,
		Guid("A840B7CE-55A4-11D3-9F5F-00C04F68E627"),
		InterfaceType( ComInterfaceType.InterfaceIsIUnknown ),
		TypeLibType( TypeLibTypeFlags.FOleAutomation )
	] 
	public interface IFlowLayerState
	{
		void SetFlowLayerState( [In, MarshalAs( UnmanagedType.Interface )] ESRI.ArcGIS.Carto.IFeatureLayer pFeatureLayer, [In] bool ShowFlow );
		/// <summary>
		/// Takes a feature layer, as SetFlowLayerState does, and returns a bool for that layer.
		/// </summary>
		bool GetFlowLayerState( [In, MarshalAs( UnmanagedType.Interface )] ESRI.ArcGIS.Carto.IFeatureLayer pFeatureLayer );
	}
	#endregion
}
