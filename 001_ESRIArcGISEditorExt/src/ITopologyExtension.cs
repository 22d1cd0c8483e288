/*
 * Declares managed bindings for COM interfaces of an editor extension: topology extension
 * interfaces and their event interfaces, a trace task, a tracking tool and point operation, and
 * geometry transformation interfaces, plus delegates matching each event method. Every interface
 * is ComImport with a fixed Guid and an IUnknown-based layout, so the runtime calls members by
 * vtable slot in declaration order, not by name. ITopologyExtension4 repeats every
 * ITopologyExtension3 member, in the same order, ahead of its own. No type here holds state or
 * code; all behaviour lives in the COM objects reached through these interfaces.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.NetworkAnalysis;
using ESRI.ArcGIS.Framework;

namespace ESRI.ArcGIS.EditorExt
{
    /// <summary>
    /// The Guid is the interface ID the runtime asks for through QueryInterface when a COM object
    /// is cast to this type, so it must match the registered interface exactly; reordering members
    /// would shift vtable slots and call the wrong method.
    /// </summary>
    [ComImport]
    [Guid("2905e4ec-7272-4e24-9b4b-6095fa995e46")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    public interface ITopologyExtension3 : ITopologyExtension2
    {
        /// <summary>
        /// DispId values matter only for late-bound IDispatch calls; calls through this
        /// IUnknown-based interface are resolved by slot position.
        /// </summary>
        [DispId(1610678272)]
        new IMapTopology MapTopology { [return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(1610678273)]
        new object CurrentTopology
        {
            // Marshalled as a bare IUnknown rather than a typed interface, so any COM object can
            // be returned or assigned, and callers must cast the result to the interface they
            // need.
            [return: MarshalAs(UnmanagedType.IUnknown)] get;
            [param: In, MarshalAs(UnmanagedType.IUnknown)] set;
        }

        /// <summary>
        /// The hint parameter is the same esriTEEventHint type that OnActiveErrorsChanged in
        /// ITopologyExtensionEvents receives.
        /// </summary>
        void ClearActiveErrors([In] esriTEEventHint hint);
        void AddActiveError([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature error, [In] esriTEEventHint hint);
        void RemoveActiveError([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature error, [In] esriTEEventHint hint);
        int FindActiveError([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature error);
        [DispId(1610678279)]
        new int ActiveErrorCount { get; }
        [DispId(1610678280)]
        new ESRI.ArcGIS.Geodatabase.esriTopologyRuleType ActiveErrorRuleType { get; }
        [DispId(1610678281)]
        new ESRI.ArcGIS.Geometry.esriGeometryType ActiveErrorGeometryType { get; }

        /// <summary>
        /// IndexerName gives the indexer's underlying property the name ActiveError instead of
        /// Item, so the COM property keeps its name; in C# it is read as ext[i].
        /// </summary>
        [IndexerName("ActiveError")]
        [DispId(1610678282)]
        new ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature this[[In] int index] { [return: MarshalAs(UnmanagedType.Interface)] get; }

        void DelayEvents([In] bool delay);

        /// <summary>
        /// A property keyed by geometry type cannot be written as a C# property, so its getter and
        /// setter are declared as get_/set_ methods marked SpecialName and are called directly as
        /// methods.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        new ESRI.ArcGIS.Display.ISymbol get_ErrorSymbol([In] ESRI.ArcGIS.Geometry.esriGeometryType geomType);

        [MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        new void set_ErrorSymbol([In] ESRI.ArcGIS.Geometry.esriGeometryType geomType, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Display.ISymbol Symbol);

        void TopologySelectionChanged();

        /// <summary>
        /// Same pattern as the error symbol accessors, keyed by esriTopologyElementSymbol instead
        /// of geometry type.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        new ESRI.ArcGIS.Display.ISymbol get_TopologySymbol([In] esriTopologyElementSymbol whichType);

        [MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        new void set_TopologySymbol([In] esriTopologyElementSymbol whichType, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Display.ISymbol Symbol);

        void TopologyGraphBuilt();
    }


    /// <summary>
    /// The only member not in ITopologyExtension3 is AutoRebuildCache; everything before it repeats
    /// the base members with new in the same order, so the inherited slots line up and the new
    /// property lands after them.
    /// </summary>
    [ComImport]
    [Guid("a8273249-c04a-40ca-96df-216594122f7e")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    public interface ITopologyExtension4 : ITopologyExtension3
    {
        [DispId(1610678272)]
        new IMapTopology MapTopology { [return: MarshalAs(UnmanagedType.Interface)] get; }

        [DispId(1610678273)]
        new object CurrentTopology
        {
            [return: MarshalAs(UnmanagedType.IUnknown)] get;
            [param: In, MarshalAs(UnmanagedType.IUnknown)] set;
        }

        new void ClearActiveErrors([In] esriTEEventHint hint);
        new void AddActiveError([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature error, [In] esriTEEventHint hint);
        new void RemoveActiveError([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature error, [In] esriTEEventHint hint);
        new int FindActiveError([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature error);

        [DispId(1610678279)]
        new int ActiveErrorCount { get; }

        [DispId(1610678280)]
        new ESRI.ArcGIS.Geodatabase.esriTopologyRuleType ActiveErrorRuleType { get; }

        [DispId(1610678281)]
        new ESRI.ArcGIS.Geometry.esriGeometryType ActiveErrorGeometryType { get; }

        [IndexerName("ActiveError")]
        [DispId(1610678282)]
        new ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature this[[In] int index] { [return: MarshalAs(UnmanagedType.Interface)] get; }

        new void DelayEvents([In] bool delay);

        [MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        new ESRI.ArcGIS.Display.ISymbol get_ErrorSymbol([In] ESRI.ArcGIS.Geometry.esriGeometryType geomType);

        [MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        new void set_ErrorSymbol([In] ESRI.ArcGIS.Geometry.esriGeometryType geomType, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Display.ISymbol Symbol);

        new void TopologySelectionChanged();

        [MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        [return: MarshalAs(UnmanagedType.Interface)]
        new ESRI.ArcGIS.Display.ISymbol get_TopologySymbol([In] esriTopologyElementSymbol whichType);

        [MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        new void set_TopologySymbol([In] esriTopologyElementSymbol whichType, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Display.ISymbol Symbol);

        new void TopologyGraphBuilt();

        /// <summary>
        /// Declared last, so it occupies the slot right after TopologyGraphBuilt; moving it earlier
        /// would misalign every later call.
        /// </summary>
        [DispId(1610809344)]
        bool AutoRebuildCache { get; [param: In] set; }
    }

    /// <summary>
    /// Each method here has a matching delegate type further down with the same parameters and
    /// marshalling, for handling these notifications as .NET events.
    /// </summary>
    [ComImport]
    [Guid("b975b9a5-5c77-42e2-a70c-c116a435ad2d")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ITopologyExtensionEvents
    {
        void OnValidate();

        void OnCurrentTopologyChanged();

        void OnActiveErrorsChanged([In] esriTEEventHint hint);

        void OnErrorDeleted([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature topologyError);

        void OnTopologySelectionChanged();
    }

    /// <summary>
    /// A separate interface with its own Guid rather than an extension of ITopologyExtensionEvents;
    /// its single method also has its own delegate.
    /// </summary>
    [ComImport]
    [Guid("1a642cb8-2f52-4e79-a20c-09a869a78e0e")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    public interface ITopologyExtensionEvents2
    {
        void OnTopologyGraphBuild();
    }

    /// <summary>
    /// ComVisible(false) keeps these delegates out of any type library exported to COM; the six of
    /// them cover the six methods of the two events interfaces, one each.
    /// </summary>
    [ComVisible(false)]
    public delegate void ITopologyExtensionEvents2_OnTopologyGraphBuildEventHandler();

    [ComVisible(false)]
    public delegate void ITopologyExtensionEvents_OnActiveErrorsChangedEventHandler([In] esriTEEventHint hint);

    [ComVisible(false)]
    public delegate void ITopologyExtensionEvents_OnCurrentTopologyChangedEventHandler();

    [ComVisible(false)]
    public delegate void ITopologyExtensionEvents_OnErrorDeletedEventHandler([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geodatabase.ITopologyErrorFeature topologyError);

    [ComVisible(false)]
    public delegate void ITopologyExtensionEvents_OnTopologySelectionChangedEventHandler();

    [ComVisible(false)]
    public delegate void ITopologyExtensionEvents_OnValidateEventHandler();

    /// <summary>
    /// OnTraceExecution takes no arguments, so anything a trace needs has to come from the
    /// implementing object itself, such as the IUtilityNetworkAnalysisExt it received in OnCreate.
    /// </summary>
    [ComImport]
    [Guid("e8f51e63-b968-11d2-babd-00c04fa33c20")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ITraceTask
    {
        void OnCreate([In, MarshalAs(UnmanagedType.Interface)] IUtilityNetworkAnalysisExt utilityNetworkAnalysis);

        void OnTraceExecution();
    }

    /// <summary>
    /// Add and Remove both take an IPoint, the same type ITrackPointOperation.Init receives
    /// alongside the tool.
    /// </summary>
    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [Guid("87a34574-42d6-4aaf-beb6-a527cbfd29d1")]
    public interface ITrackingTool
    {
        void Add([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IPoint point);

        void Remove([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IPoint point);
    }

    [ComImport]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [Guid("f90a44a1-925f-4197-8880-72e229c90eb2")]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ITrackPointOperation
    {
        /// <summary>
        /// Init is handed both the ITrackingTool and a point in one call, so the operation has the
        /// tool available for later Add or Remove calls.
        /// </summary>
        void Init([In, MarshalAs(UnmanagedType.Interface)] ITrackingTool tool, [In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IPoint point);
    }


    /// <summary>
    /// Unlike most interfaces here it has no TypeLibType flags; get_Errors is a plain method whose
    /// BSTR result is marshalled to a .NET string.
    /// </summary>
    [ComImport, Guid("cadd8326-f3ed-4c9f-94d7-36ec955c94a8"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ITransformationErrorImpl
    {
        void ClearErrors();

        [return: MarshalAs(UnmanagedType.BStr)]
        string get_Errors();
    }

    [ComImport, Guid("ffcc6082-5839-4180-922a-b82a926dd16b"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface ITransformationMethod
    {
        [DispId(1610678272)]
        string Name { [return: MarshalAs(UnmanagedType.BStr)] get; }

        [DispId(1610678273)]
        int MinNumDisplacementPoints { get; }

        [DispId(1610678274)]
        bool SupportsIdentityLinks { get; }

        /// <summary>
        /// Each side's points arrive as a count plus one by-reference IPoint marshalled as a single
        /// interface pointer, whereas ITransformationMethodGEN takes whole arrays whose lengths
        /// carry the count.
        /// </summary>
        void DefineFromControlPoints(int numDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ref IPoint fromDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] ref IPoint toDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] IEnumGeometry identifyLinks, [In, MarshalAs(UnmanagedType.Interface)] IEnvelope extent);

        /// <summary>
        /// Transform walks a whole feature cursor and takes an ITrackCancel, while TransformShape
        /// and TransformElement act on one geometry or element each and return nothing.
        /// </summary>
        void Transform([In, MarshalAs(UnmanagedType.Interface)] IFeatureCursor featureCursor, [In, MarshalAs(UnmanagedType.Interface)] ITrackCancel trackCancel);

        void TransformShape([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IGeometry geometry);

        void TransformElement([In, MarshalAs(UnmanagedType.Interface)] IElement element);
    }

    /// <summary>
    /// Has the same four operations as ITransformationMethod but not Name, MinNumDisplacementPoints
    /// or SupportsIdentityLinks, and it does not derive from it, so a cast to this type succeeds
    /// only if the COM object implements this interface too.
    /// </summary>
    [ComImport, Guid("f052e66f-3d03-4285-8efd-f63a9067a4ef"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    public interface ITransformationMethodGEN
    {
        void DefineFromControlPoints(ref IPoint[] fromDisplacementPoints, ref IPoint[] toDisplacementPoints, [In, MarshalAs(UnmanagedType.Interface)] IEnumGeometry identifyLinks, [In, MarshalAs(UnmanagedType.Interface)] IEnvelope extent);

        void Transform([In, MarshalAs(UnmanagedType.Interface)] IFeatureCursor featureCursor, [In, MarshalAs(UnmanagedType.Interface)] ITrackCancel trackCancel);

        void TransformShape([In, MarshalAs(UnmanagedType.Interface)] ESRI.ArcGIS.Geometry.IGeometry geometry);

        void TransformElement([In, MarshalAs(UnmanagedType.Interface)] IElement element);
    }

    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [Guid("d6635d59-1a3e-42be-93b6-c8dd134d5208")]
    public interface ITransformationMethodRMSError
    {

        /// <summary>
        /// Results come back through out doubles rather than return values; GetControlPointError
        /// selects one control point by int index, while GetRMSError takes no index.
        /// </summary>
        void GetControlPointError([In] int index, out double toError);

        void GetRMSError(out double toError);
    }

    [ComImport]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    [Guid("2f94ce3a-e981-4d2f-8f5e-91a2b7384f70"), TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    public interface ITransformedFeatureCursorFactory
    {
        /// <summary>
        /// Takes an existing feature cursor and a transformation method and returns another
        /// IFeatureCursor; the input cursor is not changed by this declaration's signature alone.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        IFeatureCursor Create([In, MarshalAs(UnmanagedType.Interface)] IFeatureCursor featureCursor, [In, MarshalAs(UnmanagedType.Interface)] ITransformationMethod TransformationMethod);
    }
}
