/*
 * Declares the IUnknown-based COM interface that maps a source geometric network's feature classes
 * onto a target network and loads it; the NameMapping enumeration carries the mapping from the
 * mapping calls into LoadNetwork.
 */
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	#region IGeometricNetworkIncrementalLoader
	[
	ComImport, 
	Guid("25D14687-6CAB-4D7F-A21A-F2710C377F1D"), 
	InterfaceType(ComInterfaceType.InterfaceIsIUnknown), 
	TypeLibType(TypeLibTypeFlags.FOleAutomation)
	]
	public interface IGeometricNetworkIncrementalLoader
	{
		/// <summary>
		/// Takes the target as a name object rather than an open network, and returns both the
		/// mapping and the unmapped fields as out parameters.
		/// </summary>
		void GenerateNameMapping([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.IEnumName sourceFCs, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IGeometricNetworkName TargetNetwork, [MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.Geodatabase.IEnumNameMapping fcMapping, [MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.esriSystem.IPropertySet UnmappedTargetFields);
		/// <summary>
		/// The property set is an input here, so the caller supplies it.
		/// </summary>
		void GetUnmappedTargetFields([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IGeometricNetwork TargetNetwork, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IEnumNameMapping fcMapping, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.IPropertySet UnmappedTargetFields);
		void LoadNetwork([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IEnumNameMapping fcMapping, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IGeometricNetwork TargetNetwork);
	}
	#endregion
}
