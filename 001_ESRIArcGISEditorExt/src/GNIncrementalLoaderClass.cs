using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	#region GNIncrementalLoaderClass

	/// <summary>
	/// Coclass that provides all of the ESRI.ArcGIS.EditorExt.IGeometricNetworkIncrementalLoader methods to load an inconsistent target GN by the source GN
	/// </summary>
	[
		ComImport,
		Guid("A7BF9ED5-A94C-41C9-8CC6-91E2F9484E08"),
		ClassInterface(ClassInterfaceType.None),
		TypeLibType(TypeLibTypeFlags.FCanCreate)
	]
	public class GNIncrementalLoaderClass : ESRI.ArcGIS.EditorExt.GNIncrementalLoader, IGeometricNetworkIncrementalLoader
	{
		/// <summary>
		/// Generate the NameMapping list between the source GN and the target GN
		/// </summary>
		/// <param name="sourceFCs">[in] Names of the source GN's Feature Classes</param>
		/// <param name="TargetNetwork">[in] the target Geometric Network</param>
		/// <param name="fcMapping">[out] The NameMapping list generated from mapping the source GN to target GN</param>
		/// <param name="UnmappedTargetFields">[out] RelatedName of the target GN's unmapped fields. The value in the prpertyset's key is fcMapping's fClassname, and the value is the field's RelatedName</param>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void GenerateNameMapping ( [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.IEnumName sourceFCs, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IGeometricNetworkName TargetNetwork, [MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.Geodatabase.IEnumNameMapping fcMapping, [MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.esriSystem.IPropertySet UnmappedTargetFields );

		/// <summary>
		/// Get RelatedName of the target GN's unmapped fields. The value in the prpertyset's key is fcMapping's fClassname, and the value is the field's RelatedName
		/// </summary>
		/// <param name="TargetNetwork">[in] the target Geometric Network</param>
		/// <param name="fcMapping">[in] The NameMapping list generated from mapping the source GN to target GN</param>
		/// <param name="UnmappedTargetFields">[out] RelatedName of the target GN's unmapped fields. The value in the prpertyset's key is fcMapping's fClassname, and the value is the field's RelatedName</param>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void GetUnmappedTargetFields ( [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IGeometricNetwork TargetNetwork, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IEnumNameMapping fcMapping, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.IPropertySet UnmappedTargetFields );

		/// <summary>
		/// Convert a source GN to a target GN
		/// </summary>
		/// <param name="fcMapping">[in] The NameMapping list between the source GN's Feature Classes and the target GN's Feature Classes</param>
		/// <param name="TargetNetwork">[in] the target GN</param>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void LoadNetwork ( [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IEnumNameMapping fcMapping, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IGeometricNetwork TargetNetwork );
	}
	#endregion
}
