/*
 * Declares COM interop views of native ArcGIS editor-extension objects: map topology, an
 * edge-modify edit task, network analysis (networks, flags, barriers, results, weight filters) and
 * an object loader dialog. Each interface is IUnknown-based, so calls go through native vtable
 * slots in member declaration order, and nothing here has a managed body. Because no member uses
 * PreserveSig, each native method returns an HRESULT: the runtime raises an exception on a failure
 * code and turns the final out-retval parameter into the managed return value. The interfaces
 * share no state; they are obtained by casting a native object that implements them.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	/// <summary>
	/// A ComImport interface's own slots begin after IUnknown's three, so every member here must
	/// match the native vtable in count and order, whatever the base interface declares.
	/// </summary>
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FOleAutomation)]
	[Guid("81942F98-D01B-4099-8180-39E371DEC9D0")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IMapTopology2 : IMapTopology
	{
		/// <summary>
		/// A read-write property uses two slots, getter then setter, each marshaling the string as
		/// a BSTR.
		/// </summary>
		[DispId(1610678272)]
		string Name
		{
			// InternalCall with MethodCodeType.Runtime means the runtime dispatches the call to
			// the COM object; there is no managed implementation to step into.
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			[param: In]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1610678274)]
		double ClusterTolerance
		{
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			[param: In]
			set;
		}

		/// <summary>
		/// The index is passed by value; whether it is in range is checked only by the native
		/// object, which reports a bad value as a failing HRESULT and so as an exception here.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void RemoveClass([In] int index);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void ClearClasses();

		/// <summary>
		/// The feature class is passed as a plain interface pointer; MarshalAs(Interface) keeps it
		/// from being wrapped as an IDispatch or VARIANT.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddClass([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IFeatureClass fclass);

		[DispId(1610678279)]
		int ClassCount
		{
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			get;
		}

		/// <summary>
		/// IndexerName makes the compiled property Class rather than Item, so the indexer appears
		/// under that name to reflection and to other languages.
		/// </summary>
		[IndexerName("Class")]
		[DispId(1610678280)]
		ESRI.ArcGIS.Geodatabase.IFeatureClass this[[In] int index]
		{
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[DispId(1610678281)]
		ESRI.ArcGIS.Geometry.ISpatialReference SpatialReference
		{
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			[param: In]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		/// <summary>
		/// Read-only: only a getter slot exists, so there is no way to replace the topology graph
		/// through this interface.
		/// </summary>
		[DispId(1610678283)]
		ESRI.ArcGIS.Geodatabase.ITopologyGraph Cache
		{
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		/// <summary>
		/// Native form is HRESULT FindClass(IFeatureClass*, long*), with the out value lifted into
		/// the int return.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		int FindClass([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IFeatureClass fclass);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void RemoveLayer([In] int index);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void ClearLayers();

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddLayer([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.IFeatureLayer Layer);

		/// <summary>
		/// The DispId values matter only for late-bound IDispatch calls; with InterfaceIsIUnknown,
		/// slot position alone decides which native method runs.
		/// </summary>
		[DispId(1610743811)]
		int LayerCount
		{
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
			get;
		}

		/// <summary>
		/// An indexed property with a parameter can't be written as a C# property other than the
		/// indexer, so the getter is exposed as a SpecialName method named get_Layer.
		/// </summary>
		[SpecialName]
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		ESRI.ArcGIS.Carto.IFeatureLayer get_Layer([In] int index);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		int FindLayer([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.IFeatureLayer Layer);
	}

	/// <summary>
	/// FHidden marks the interface as hidden in type library browsers; it has no effect on how
	/// calls are made.
	/// </summary>
	[ComImport]
	[TypeLibType((TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FOleAutomation))]
	[Guid("DC895DFB-9FAD-4DAC-AC1D-84B4939A8203")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IModifyEdgeTask : ESRI.ArcGIS.Editor.IEditTask
	{
		[DispId(1610678272)]
		string Name
		{
			[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		/// <summary>
		/// Both the editor and the previously active task go in as interface pointers; neither is
		/// returned or changed by the call.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		void Activate([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Editor.IEditor Editor, [In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Editor.IEditTask oldTask);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		void Deactivate();

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		void OnFinishSketch();

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		void OnDeleteSketch();
	}

	/// <summary>
	/// The properties below are written on single lines but still take slots after the methods, in
	/// the order written, so moving one changes which native method every later member reaches.
	/// </summary>
	[ComImport]
	[Guid("F5D2A40D-C2E5-11D2-BABF-00C04FA33C20")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	[TypeLibType(TypeLibTypeFlags.FOleAutomation)]
	public interface INetworkAnalysisExt
	{
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddNetwork([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IGeometricNetwork geometricNetwork);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void DeleteNetwork([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IGeometricNetwork geometricNetwork);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddLayer([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.ILayer Layer);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void DropLayer([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.ILayer Layer);

		/// <summary>
		/// Indexed getter exposed as a method, as with get_Layer above; FeatureLayerCount is the
		/// companion count property.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		[SpecialName]
		ESRI.ArcGIS.Carto.IFeatureLayer get_FeatureLayer([In] int index);

		/// <summary>
		/// Getter-only, returning the network as an interface pointer.
		/// </summary>
		ESRI.ArcGIS.Geodatabase.IGeometricNetwork CurrentNetwork { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.Interface)] get; }

		int NetworkCount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

		int FeatureLayerCount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

		int SnapTolerance { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
	}

	[ComImport]
	[Guid("40BDBFC2-67D4-11D3-9F63-00C04F68E627")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	[TypeLibType(TypeLibTypeFlags.FOleAutomation)]
	public interface INetworkAnalysisExtBarriers
	{
		/// <summary>
		/// Adding junction barriers and reading edge barriers are interleaved because the
		/// declaration order must follow the native slot order, not a logical grouping.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddJunctionBarrier([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.NetworkAnalysis.IJunctionFlagDisplay barrier);

		[SpecialName]
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		ESRI.ArcGIS.NetworkAnalysis.IEdgeFlagDisplay get_EdgeBarrier([In] int index);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddEdgeBarrier([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.NetworkAnalysis.IEdgeFlagDisplay barrier);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void SetDisabledLayer([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.IFeatureLayer disabledLayer, [In] bool isDisabled);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		bool GetDisabledLayer([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Carto.IFeatureLayer pFeatureLayer);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void ClearBarriers();

		/// <summary>
		/// Both results come back through out parameters, marshaled as interface pointers the
		/// callee creates; the caller passes in nothing.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void CreateElementBarriers([MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.NetworkAnalysis.INetElementBarriers junctionBarriers, [MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.NetworkAnalysis.INetElementBarriers edgeBarriers);

		/// <summary>
		/// The single barrier object is returned through an out parameter rather than the return
		/// value, matching a native method with no retval.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void CreateSelectionBarriers([MarshalAs(UnmanagedType.Interface)] out ESRI.ArcGIS.NetworkAnalysis.ISelectionSetBarriers selectionBarriers);
	}

	[ComImport]
	[Guid("40BDBFC3-67D4-11D3-9F63-00C04F68E627")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	[TypeLibType(TypeLibTypeFlags.FOleAutomation)]
	public interface INetworkAnalysisExtFlags
	{
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddEdgeFlag([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.NetworkAnalysis.IEdgeFlagDisplay EdgeFlag);

		[SpecialName]
		[return: MarshalAs(UnmanagedType.Interface)]
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		ESRI.ArcGIS.NetworkAnalysis.IJunctionFlagDisplay get_JunctionFlag([In] int index);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddJunctionFlag([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.NetworkAnalysis.IJunctionFlagDisplay JunctionFlag);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void ClearFlags();

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[SpecialName]
		[return: MarshalAs(UnmanagedType.Interface)]
		ESRI.ArcGIS.NetworkAnalysis.IEdgeFlagDisplay get_EdgeFlag([In] int index);

		int EdgeFlagCount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

		int JunctionFlagCount { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
	}

	[ComImport]
	[Guid("40BDBFC4-67D4-11D3-9F63-00C04F68E627")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	[TypeLibType(TypeLibTypeFlags.FOleAutomation)]
	public interface INetworkAnalysisExtResults
	{
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void ClearResults();

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void SetResults([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IEnumNetEID junctionEIDs, [In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IEnumNetEID edgeEIDs);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void CreateSelection([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IEnumNetEID junctionEIDs, [In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.IEnumNetEID edgeEIDs);

		/// <summary>
		/// A C# bool on a COM interface marshals as VARIANT_BOOL by default, where true is -1 and
		/// false is 0 on the native side.
		/// </summary>
		bool ResultsAsSelection { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] set; }
	}

	[ComImport]
	[Guid("A4B801B6-736B-11D3-9F67-00C04F68E627")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	[TypeLibType(TypeLibTypeFlags.FOleAutomation)]
	public interface INetworkAnalysisExtWeightFilter
	{
		/// <summary>
		/// Two values come back through out parameters, so the native method has no retval and the
		/// managed method returns void.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void GetFilterType([In] ESRI.ArcGIS.Geodatabase.esriElementType elementType, out ESRI.ArcGIS.NetworkAnalysis.esriWeightFilterType weightFilterType, out bool applyNotOperator);

		/// <summary>
		/// MarshalAs(Struct) on an object maps to a VARIANT, so the range ends can hold any
		/// VARIANT-compatible type; the caller must cast them.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void GetFilterRange([In] ESRI.ArcGIS.Geodatabase.esriElementType elementType, [In] int index, [MarshalAs(UnmanagedType.Struct)] out object fromValue, [MarshalAs(UnmanagedType.Struct)] out object toValue);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void SetFilterType([In] ESRI.ArcGIS.Geodatabase.esriElementType elementType, [In] ESRI.ArcGIS.NetworkAnalysis.esriWeightFilterType weightFilterType, [In] bool applyNotOperator);

		/// <summary>
		/// Range ends go in as VARIANTs; a boxed double travels as VT_R8 and a boxed int as VT_I4,
		/// for example.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void AddFilterRange([In] ESRI.ArcGIS.Geodatabase.esriElementType elementType, [In][MarshalAs(UnmanagedType.Struct)] object fromValue, [In][MarshalAs(UnmanagedType.Struct)] object toValue);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void ClearRanges([In] ESRI.ArcGIS.Geodatabase.esriElementType elementType);

		/// <summary>
		/// Count per element type, exposed as a SpecialName getter because it takes a parameter.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		[SpecialName]
		int get_FilterRangeCount([In] ESRI.ArcGIS.Geodatabase.esriElementType elementType);

		string JunctionWeightFilterName { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }

		string FromToEdgeWeightFilterName { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }

		string ToFromEdgeWeightFilterName { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
	}

	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FOleAutomation)]
	[Guid("F27600D9-152E-11D3-9F97-00C04F6BDF0E")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IObjectLoaderUI
	{
		/// <summary>
		/// The editor is passed by reference to a pointer but marked In, so any pointer the callee
		/// writes back is not copied to the caller's variable.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void Editor([In][MarshalAs(UnmanagedType.Interface)] ref ESRI.ArcGIS.Editor.IEditor Editor);

		/// <summary>
		/// ComAliasName only records the type library alias for the window handle; the handle still
		/// travels as a 32-bit int, which truncates a 64-bit handle value.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
		void Show([In] bool Show, [In] bool simpleLoader, [In][ComAliasName("esriSystem.OLE_HANDLE")] int parentHWnd);
	}

	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FOleAutomation)]
	[Guid("BBB6B9DD-1F53-11D3-9FAA-00C04F6BDF0E")]
	[InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IObjectLoaderUIProperties
	{
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		ESRI.ArcGIS.esriSystem.IName GetSourceFullName([In] int index);

		/// <summary>
		/// The name object to remove is passed as an interface pointer; what happens when it is not
		/// in the list is up to the native object.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		void DeleteSourceFullName([In][MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.esriSystem.IName sourceName);

		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		void DeleteAllSources();

		/// <summary>
		/// Declared as a method, not a property, so callers write DataSourceCount() with
		/// parentheses; the int is the native retval.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		int DataSourceCount();
	}
}
