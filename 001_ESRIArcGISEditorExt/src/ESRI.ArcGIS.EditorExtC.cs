#pragma warning disable 1591

using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.NetworkAnalysis;
using ESRI.ArcGIS.SystemUI;

namespace ESRI.ArcGIS.EditorExt
{

    /// <summary>
    /// ClassInterfaceType.None means no class interface is exposed to COM, so callers reach these
    /// members only through TopologyLayerFactory and ILayerFactory, and FCanCreate marks the class
    /// as creatable with new.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("DC920630-3F82-48F6-80EC-59F471A702EC")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    public class TopologyLayerFactoryClass : TopologyLayerFactory, ILayerFactory
    {
        /// <summary>
        /// The marshaler turns the returned BSTR into a managed string and releases the native
        /// copy.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_PublicName();

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_LayerCategory();

        /// <summary>
        /// The enumerator comes back as an interface pointer wrapped for managed use, and callers
        /// walk it through IEnumLayer.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern IEnumLayer LoadLayers();

        /// <summary>
        /// inputObject is passed as a bare IUnknown pointer, the same marshaling Create uses, so
        /// any COM-visible object can be offered.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool get_CanCreate([MarshalAs(UnmanagedType.IUnknown), In] object inputObject);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern IEnumLayer Create([MarshalAs(UnmanagedType.IUnknown), In] object inputObject);
    }

    /// <summary>
    /// The explicit values 0 to 2 are what cross into COM as integers, so renumbering a member
    /// would make it mean something else to the native side.
    /// </summary>
    [Guid("8090102B-F2CA-11D2-9F6A-00C04F6BDF0E")]
    public enum esriAnalysisType
    {
        esriAnalysisOnAllFeatures = 0,
        esriAnalysisOnSelectedFeatures = 1,
        esriAnalysisOnNonSelectedFeatures = 2,
    }

    /// <summary>
    /// Beyond OnCreate and OnTraceExecution, ITraceTaskResults is reachable only by casting, which
    /// makes the runtime query the native object for that interface.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("D1817633-B971-11D2-BABD-00C04FA33C20")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    public class TraceDownstreamTaskClass : TraceDownstreamTask, ITraceTask, ITraceTaskResults
    {
        /// <summary>
        /// The analysis extension is handed over as an interface pointer, so the native task refers
        /// to the same object the caller holds.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void OnCreate([MarshalAs(UnmanagedType.Interface), In] IUtilityNetworkAnalysisExt utilityNetworkAnalysis);

        /// <summary>
        /// With no return value and no PreserveSig setting, a failing HRESULT from the native call
        /// surfaces as a COMException here.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void OnTraceExecution();
    }

    /// <summary>
    /// Declares the same two members as the downstream task, and additionally lists
    /// ITracePathTaskResults, reachable by cast.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("C6E19B35-F1B2-11D2-9F68-00C04F6BDF0E")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    public class TracePathTaskClass : TracePathTask, ITraceTask, ITraceTaskResults, ITracePathTaskResults
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void OnCreate([MarshalAs(UnmanagedType.Interface), In] IUtilityNetworkAnalysisExt utilityNetworkAnalysis);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void OnTraceExecution();
    }

    /// <summary>
    /// Mirrors the downstream task class: same two dispatched members and the same interface list
    /// apart from its own coclass interface.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("FD31AD61-B971-11D2-BABD-00C04FA33C20")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    public class TraceUpstreamTaskClass : TraceUpstreamTask, ITraceTask, ITraceTaskResults
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void OnCreate([MarshalAs(UnmanagedType.Interface), In] IUtilityNetworkAnalysisExt utilityNetworkAnalysis);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void OnTraceExecution();
    }

    /// <summary>
    /// IOperation and IEditOperation both name MenuString, CanUndo, CanRedo, Do, Undo and Redo, so
    /// each appears twice: a public virtual member and an explicit IEditOperation member that binds
    /// that interface's slots separately.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("81DA63DD-D15C-4D2F-833C-547B991B81D6")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    public class TrackPointOperationClass : TrackPointOperation, IOperation, ITrackPointOperation, IEditOperation
    {
        /// <summary>
        /// Read-only; the getter's BSTR result is converted to a managed string.
        /// </summary>
        public virtual extern string MenuString { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        /// <summary>
        /// Reached only through a reference typed as IEditOperation, never through the class type
        /// itself.
        /// </summary>
        extern string IEditOperation.MenuString
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        /// <summary>
        /// CanUndo and CanRedo below are read-only and each has a twin bound to IEditOperation.
        /// </summary>
        public virtual extern bool CanUndo { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        extern bool IEditOperation.CanUndo
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        public virtual extern bool CanRedo { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        extern bool IEditOperation.CanRedo
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
        }

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Do();

        /// <summary>
        /// Called only via an IEditOperation reference; a call through the class type goes to the
        /// public Do instead.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IEditOperation.Do();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Undo();

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IEditOperation.Undo();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Redo();

        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void IEditOperation.Redo();

        /// <summary>
        /// Both arguments are passed as interface pointers; nothing in this declaration checks them
        /// before the native call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Init([MarshalAs(UnmanagedType.Interface), In] ITrackingTool tool, [MarshalAs(UnmanagedType.Interface), In] IPoint point);
    }

    /// <summary>
    /// Casting to any listed interface queries the one native object, so flags, barriers, weights,
    /// results and flow settings set through different interfaces all act on the same instance.
    /// </summary>
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("98528F9B-B971-11D2-BABD-00C04FA33C20")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComImport]
    public class UtilityNetworkAnalysisExtClass : UtilityNetworkAnalysisExt, IExtension, INetworkAnalysisExt, IUtilityNetworkAnalysisExt, INetworkAnalysisExtFlags, INetworkAnalysisExtBarriers, INetworkAnalysisExtWeights, INetworkAnalysisExtWeightFilter, INetworkAnalysisExtResults, INetworkAnalysisExtResultColor, ITraceTasks, ISupportErrorInfo, IUtilityNetworkAnalysisExtFlow, IFlowLayerState, IDocumentVersionSupportGEN
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_Name();

        /// <summary>
        /// The VARIANT is passed by reference, so the native side can replace it and the caller's
        /// variable sees the new value.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Startup([MarshalAs(UnmanagedType.Struct), In] ref object initializationData);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void Shutdown();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AddNetwork([MarshalAs(UnmanagedType.Interface), In] IGeometricNetwork geometricNetwork);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void DeleteNetwork([MarshalAs(UnmanagedType.Interface), In] IGeometricNetwork geometricNetwork);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AddLayer([MarshalAs(UnmanagedType.Interface), In] ILayer Layer);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void DropLayer([MarshalAs(UnmanagedType.Interface), In] ILayer Layer);

        /// <summary>
        /// Accessors with an index argument appear as get_ methods rather than C# properties, and
        /// the valid index range is checked natively.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern IFeatureLayer get_FeatureLayer([In] int index);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AddEdgeFlag([MarshalAs(UnmanagedType.Interface), In] IEdgeFlagDisplay EdgeFlag);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern IJunctionFlagDisplay get_JunctionFlag([In] int index);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AddJunctionFlag([MarshalAs(UnmanagedType.Interface), In] IJunctionFlagDisplay JunctionFlag);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ClearFlags();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AddJunctionBarrier([MarshalAs(UnmanagedType.Interface), In] IJunctionFlagDisplay barrier);

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern IEdgeFlagDisplay get_EdgeBarrier([In] int index);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AddEdgeBarrier([MarshalAs(UnmanagedType.Interface), In] IEdgeFlagDisplay barrier);

        /// <summary>
        /// Pairs with GetDisabledLayer, which reads back the flag stored for a given feature layer.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void SetDisabledLayer([MarshalAs(UnmanagedType.Interface), In] IFeatureLayer disabledLayer, [In] bool isDisabled);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool GetDisabledLayer([MarshalAs(UnmanagedType.Interface), In] IFeatureLayer pFeatureLayer);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ClearBarriers();

        /// <summary>
        /// Both barrier objects come back through out parameters, so a caller receives two separate
        /// interface references from one call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void CreateElementBarriers([MarshalAs(UnmanagedType.Interface)] out INetElementBarriers junctionBarriers, [MarshalAs(UnmanagedType.Interface)] out INetElementBarriers edgeBarriers);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void CreateSelectionBarriers([MarshalAs(UnmanagedType.Interface)] out ISelectionSetBarriers selectionBarriers);

        /// <summary>
        /// The filter type and the not-operator flag for the given element type are returned
        /// together through two out parameters.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void GetFilterType([In] esriElementType elementType, out esriWeightFilterType weightFilterType, out bool applyNotOperator);

        /// <summary>
        /// Both range ends come back as VARIANTs, so the boxed managed type of fromValue and
        /// toValue depends on what the native side stored.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void GetFilterRange([In] esriElementType elementType, [In] int index, [MarshalAs(UnmanagedType.Struct)] out object fromValue, [MarshalAs(UnmanagedType.Struct)] out object toValue);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void SetFilterType([In] esriElementType elementType, [In] esriWeightFilterType weightFilterType, [In] bool applyNotOperator);

        /// <summary>
        /// The runtime picks the VARIANT type from each boxed argument, so passing 5 sends VT_I4
        /// while 5.0 sends VT_R8.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void AddFilterRange([In] esriElementType elementType, [MarshalAs(UnmanagedType.Struct), In] object fromValue, [MarshalAs(UnmanagedType.Struct), In] object toValue);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ClearRanges([In] esriElementType elementType);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void ClearResults();

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void SetResults([MarshalAs(UnmanagedType.Interface), In] IEnumNetEID junctionEIDs, [MarshalAs(UnmanagedType.Interface), In] IEnumNetEID edgeEIDs);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void CreateSelection([MarshalAs(UnmanagedType.Interface), In] IEnumNetEID junctionEIDs, [MarshalAs(UnmanagedType.Interface), In] IEnumNetEID edgeEIDs);

        /// <summary>
        /// The Guid is passed by reference, so the native method receives a pointer to it rather
        /// than a copy by value.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void InterfaceSupportsErrorInfo([In] ref Guid riid);

        /// <summary>
        /// Pairs with GetFlowLayerState, which reads the flag back for the same feature layer.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern void SetFlowLayerState([MarshalAs(UnmanagedType.Interface), In] IFeatureLayer pFeatureLayer, [In] bool ShowFlow);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool GetFlowLayerState([MarshalAs(UnmanagedType.Interface), In] IFeatureLayer pFeatureLayer);

        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern bool IsSupportedAtVersion([In] esriArcGISVersion docVersion);

        /// <summary>
        /// The VARIANT result is unboxed into whatever managed type matches its native type.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Struct)]
        public virtual extern object ConvertToSupportedObject([In] esriArcGISVersion docVersion);

        /// <summary>
        /// The returned network is an interface pointer wrapped for managed use; it is not a
        /// managed copy.
        /// </summary>
        public virtual extern IGeometricNetwork CurrentNetwork { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.Interface)] get; }

        public virtual extern int NetworkCount { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        public virtual extern int FeatureLayerCount { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        public virtual extern int SnapTolerance { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern IEdgeFlagDisplay get_EdgeFlag([In] int index);

        public virtual extern int EdgeFlagCount { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        public virtual extern int JunctionFlagCount { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        /// <summary>
        /// One of the few settable properties here: both accessors dispatch to the native object.
        /// </summary>
        public virtual extern bool ResultsAsSelection { [MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall)] set; }

        /// <summary>
        /// Takes the element type as an argument, so it is exposed as a method instead of a
        /// property.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        public virtual extern int get_FilterRangeCount([In] esriElementType elementType);

        /// <summary>
        /// The three filter names below are read-only BSTR properties converted to managed strings.
        /// </summary>
        public virtual extern string JunctionWeightFilterName { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        public virtual extern string FromToEdgeWeightFilterName { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        public virtual extern string ToFromEdgeWeightFilterName { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; }

        public virtual extern bool TraceEnds { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        public virtual extern esriFlowElements TraceFlowElements { [MethodImpl(MethodImplOptions.InternalCall)] get; }

        public virtual extern bool TraceIndeterminateFlow { [MethodImpl(MethodImplOptions.InternalCall)] get; }
    }

    /// <summary>
    /// Values 0 to 3 are the integers exchanged with COM; esriTENone is the zero value and so the
    /// default.
    /// </summary>
    [Guid("218FAF18-4F04-48FF-A8A4-F074CDA2BFE6")]
    public enum esriTEEventHint
    {
        esriTENone = 0,
        esriTEFixedActiveErrors = 1,
        esriTEDeletedActiveErrors = 2,
        esriTEValidate = 3,
    }

    /// <summary>
    /// Numbering starts at 1, so default(esriTopologyElementSymbol), which is 0, matches no named
    /// member.
    /// </summary>
    [Guid("01084232-F7D9-4AC6-BF20-897B108907EF")]
    public enum esriTopologyElementSymbol
    {
        esriTESelectedNodeSymbol = 1,
        esriTESelectedEdgeSymbol = 2,
        esriTENodeSymbol = 3,
    }

    /// <summary>
    /// Exposes only ITransformedFeatureCursorFactory besides its coclass interface, so Create is
    /// its single dispatched member.
    /// </summary>
    [ComImport]
    [Guid("CAFD418A-8188-47B9-BA9A-1716F752194D")]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [ClassInterface(ClassInterfaceType.None)]
    public class TransformedFeatureCursorFactoryClass : TransformedFeatureCursorFactory, ITransformedFeatureCursorFactory
    {
        /// <summary>
        /// Takes an existing cursor and a transformation method as interface pointers and returns
        /// another cursor interface from the native side.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern IFeatureCursor Create([MarshalAs(UnmanagedType.Interface), In] IFeatureCursor featureCursor, [MarshalAs(UnmanagedType.Interface), In] ITransformationMethod TransformationMethod);
    }
}

#pragma warning restore 1591
