/*
 * Declares COM interop interfaces and event delegates through which managed code calls native
 * editor-extension objects. The interfaces cover piecewise transformations built from control
 * points and applied to measure and point buffers, and a window-handle getter. They also cover
 * tablet ink start and stop with gesture callbacks, and topology error tracking with per-type
 * symbols. No member has a managed body; each call goes through the COM object the runtime wraps.
 * The member order of each IUnknown interface must therefore match the native vtable slot order,
 * and each Guid must match the native interface identifier or casts to the interface fail.
 */
namespace ESRI.ArcGIS.EditorExt
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using ESRI.ArcGIS;
    using ESRI.ArcGIS.Display;
    using ESRI.ArcGIS.esriSystem;
    using ESRI.ArcGIS.Geodatabase;
    using ESRI.ArcGIS.Geometry;

    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("3A1C71CD-DE10-48D7-BA93-A5A38BB0C42A")]
    public interface IPiecewiseTransformation : ITransformation
    {
        /// <summary>
        /// A typical call passes ref a[0] and ref b[0] for two arrays already allocated. For
        /// example, with 3 measures both arrays have at least 3 elements, because the output is
        /// written in place and never allocated here.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformMeasuresFF(esriTransformDirection Direction, int cMeasures, ref double inMeasures, ref double outMeasures);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformMeasuresFI(esriTransformDirection Direction, int cMeasures, ref double inMeasures, ref int outMeasures);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformMeasuresIF(esriTransformDirection Direction, int cMeasures, ref int inMeasures, ref double outMeasures);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformMeasuresII(esriTransformDirection Direction, int cMeasures, ref int inMeasures, ref int outMeasures);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformPointsFF(esriTransformDirection Direction, int cPoints, ref double inPoints, ref double outPoints);
        /// <summary>
        /// Only this overload marks its input with [In]. It still passes the address of the
        /// caller's double, so the call shape matches the other overloads.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformPointsFI(esriTransformDirection Direction, int cPoints, [In] ref double inPoints, ref int outPoints);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformPointsIF(esriTransformDirection Direction, int cPoints, ref int inPoints, ref double outPoints);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformPointsII(esriTransformDirection Direction, int cPoints, ref int inPoints, ref int outPoints);
        /// <summary>
        /// fromPoints and toPoints are refs to the first IPoint of caller arrays of numPoints
        /// entries each. identityLinks and extent go across as plain interface pointers.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void DefineFromControlPoints(bool NaturalNeighbor, [In] int numPoints, [In, MarshalAs(UnmanagedType.Interface)] ref IPoint fromPoints, [In, MarshalAs(UnmanagedType.Interface)] ref IPoint toPoints, [In, MarshalAs(UnmanagedType.Interface)] IEnumGeometry identityLinks, [In, MarshalAs(UnmanagedType.Interface)] IEnvelope extent);
        /// <summary>
        /// It takes the same inputs as DefineFromControlPoints but as WKSPointZ structs.
        /// FRestricted marks the method as hidden from automation clients in the type library.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), TypeLibFunc(TypeLibFuncFlags.FRestricted)]
        void DefineFromControlPointsEx(bool NaturalNeighbor, [In] int numPoints, [In, ComAliasName("esriSystem.WKSPointZ")] ref WKSPointZ fromPoints, [In, ComAliasName("esriSystem.WKSPointZ")] ref WKSPointZ toPoints, [In, MarshalAs(UnmanagedType.Interface)] IEnumGeometry identityLinks, [In, MarshalAs(UnmanagedType.Interface)] IEnvelope extent);
    }

    /// <summary>
    /// Arrays here marshal as SAFEARRAYs, so each array carries its own length and no count
    /// parameter is needed. FOleAutomation declares the interface automation-compatible, so the
    /// standard OLE marshaler can proxy it.
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("A929744D-36CB-4B4F-8108-597221C9F260")]
    public interface IPiecewiseTransformationGEN
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformMeasuresFF([In] esriTransformDirection direction, [In] ref double[] inMeasures, [In, Out] ref double[] outMeasures);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformMeasuresFI([In] esriTransformDirection direction, [In] ref double[] inMeasures, [In, Out] ref int[] outMeasures);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformMeasuresIF([In] esriTransformDirection direction, [In] ref int[] inMeasures, [In, Out] ref double[] outMeasures);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformMeasuresII([In] esriTransformDirection direction, [In] ref int[] inMeasures, [In, Out] ref int[] outMeasures);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformPointsFF([In] esriTransformDirection direction, [In] ref double[] inPoints, [In, Out] ref double[] outPoints);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformPointsFI([In] esriTransformDirection direction, [In] ref double[] inPoints, [In, Out] ref int[] outPoints);
        /// <summary>
        /// Unlike its neighbours, direction lacks [In] here. A by-value enum is input-only by
        /// default, so it marshals the same way.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformPointsIF(esriTransformDirection direction, [In] ref int[] inPoints, [In, Out] ref double[] outPoints);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TransformPointsII([In] esriTransformDirection direction, [In] ref int[] inPoints, [In, Out] ref int[] outPoints);
        /// <summary>
        /// Each array's own length takes the place of the numPoints count used by the pointer-based
        /// form.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void DefineFromControlPoints([In] bool NaturalNeighbor, [In] ref IPoint[] fromPoints, [In] ref IPoint[] toPoints, [In, MarshalAs(UnmanagedType.Interface)] IEnumGeometry identityLinks, [In, MarshalAs(UnmanagedType.Interface)] IEnvelope extent);
        [MethodImpl(MethodImplOptions.InternalCall), TypeLibFunc(TypeLibFuncFlags.FRestricted)]
        void DefineFromControlPointsEx([In] bool NaturalNeighbor, [In] ref WKSPointZ[] fromPoints, [In] ref WKSPointZ[] toPoints, [In, MarshalAs(UnmanagedType.Interface)] IEnumGeometry identityLinks, [In, MarshalAs(UnmanagedType.Interface)] IEnvelope extent);
    }

    /// <summary>
    /// Both methods take a 32-bit int. ComAliasName only records the type-library type name,
    /// OLE_HANDLE or OLE_COLOR, and does not change how the value is passed.
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("AFB77C9C-C7DA-477E-BF22-E3B07EBD3F07")]
    public interface IProtectNameEditorExt
    {
        [MethodImpl(MethodImplOptions.InternalCall)]
        void ProtectOLE_HANDLE([ComAliasName("esriSystem.OLE_HANDLE")] int aHandle);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void ProtectOLE_COLOR([ComAliasName("esriSystem.OLE_COLOR")] int aColor);
    }

    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("7750CBEC-9941-4CB6-ADB6-12027E7FD468")]
    public interface ISharedFeaturesWindowAdmin
    {
        /// <summary>
        /// This is the only member, so its getter occupies the first slot after IUnknown. It
        /// returns the window handle as a 32-bit int.
        /// </summary>
        [DispId(0x60010000), ComAliasName("esriSystem.OLE_HANDLE")]
        int hWnd { [MethodImpl(MethodImplOptions.InternalCall)] [return: ComAliasName("esriSystem.OLE_HANDLE")] get; }
    }

    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("E0972C64-0A30-4088-BE64-6C172648E727")]
    public interface ITabletExt
    {
        /// <summary>
        /// The default values are compiled into each call site, so Start() and Stop() send false to
        /// the native object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Start([In] bool bGesturesOnly = false);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Stop([In] bool bKeepInk = false);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void Clear();
    }

    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("1C1873A3-FA7F-4320-9E30-A4F60EBF0B3E")]
    public interface ITabletExtEvents
    {
        /// <summary>
        /// UnmanagedType.Struct marshals hotPoint as a VARIANT that arrives as object. The
        /// signature does not fix its runtime type, so callers must test it before casting.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnGesture([In] ESRITPCGestures gestureType, [In, MarshalAs(UnmanagedType.Struct)] object hotPoint);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnStart();
        [MethodImpl(MethodImplOptions.InternalCall)]
        void OnStop();
    }

    /// <summary>
    /// These three delegates repeat the ITabletExtEvents signatures one for one, marshalling
    /// attributes included. ComVisible(false) keeps them out of what the assembly exposes to COM.
    /// </summary>
    [ComVisible(false)]
    public delegate void ITabletExtEvents_OnGestureEventHandler([In] ESRITPCGestures gestureType, [In, MarshalAs(UnmanagedType.Struct)] object hotPoint);

    [ComVisible(false)]
    public delegate void ITabletExtEvents_OnStartEventHandler();

    [ComVisible(false)]
    public delegate void ITabletExtEvents_OnStopEventHandler();

    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("371CE055-61E6-491B-8B0B-DE08AB846D0E")]
    public interface ITopologyExtension
    {
        /// <summary>
        /// Each method that changes the active error set takes an esriTEEventHint, passed through
        /// unchanged to the native object.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void ClearActiveErrors([In] esriTEEventHint hint);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void AddActiveError([In, MarshalAs(UnmanagedType.Interface)] ITopologyErrorFeature error, [In] esriTEEventHint hint);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void RemoveActiveError([In, MarshalAs(UnmanagedType.Interface)] ITopologyErrorFeature error, [In] esriTEEventHint hint);
        [MethodImpl(MethodImplOptions.InternalCall)]
        int FindActiveError([In, MarshalAs(UnmanagedType.Interface)] ITopologyErrorFeature error);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void DelayEvents([In] bool delay);
        /// <summary>
        /// Symbols keyed by a parameter are declared as get_/set_ method pairs because C# cannot
        /// declare a named property with an argument. set_ErrorSymbol replaces the symbol stored
        /// for that geometry type.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        ISymbol get_ErrorSymbol([In] esriGeometryType geomType);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_ErrorSymbol([In] esriGeometryType geomType, [In, MarshalAs(UnmanagedType.Interface)] ISymbol Symbol);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TopologySelectionChanged();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        ISymbol get_TopologySymbol([In] esriTopologyElementSymbol whichType);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_TopologySymbol([In] esriTopologyElementSymbol whichType, [In, MarshalAs(UnmanagedType.Interface)] ISymbol Symbol);
    }

    /// <summary>
    /// Managed COM interop does not place inherited members in a derived interface's vtable. This
    /// interface therefore repeats the base methods, and its slot layout is exactly the order
    /// listed here. The two properties come first and the ActiveError members sit in the middle, so
    /// reordering any member shifts every later call onto the wrong native method.
    /// </summary>
    [ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), TypeLibType(TypeLibTypeFlags.FOleAutomation), Guid("FF049FF6-69F7-4232-896D-34ACB4BEDF53")]
    public interface ITopologyExtension2 : ITopologyExtension
    {
        [DispId(0x60010000)]
        IMapTopology MapTopology { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        /// <summary>
        /// The value is typed as object and marshalled as IUnknown. Callers must cast it to the
        /// interface they need, and the setter accepts any COM object.
        /// </summary>
        [DispId(0x60010001)]
        object CurrentTopology { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.IUnknown)] get; [MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.IUnknown)] set; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void ClearActiveErrors([In] esriTEEventHint hint);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void AddActiveError([In, MarshalAs(UnmanagedType.Interface)] ITopologyErrorFeature error, [In] esriTEEventHint hint);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void RemoveActiveError([In, MarshalAs(UnmanagedType.Interface)] ITopologyErrorFeature error, [In] esriTEEventHint hint);
        [MethodImpl(MethodImplOptions.InternalCall)]
        int FindActiveError([In, MarshalAs(UnmanagedType.Interface)] ITopologyErrorFeature error);
        /// <summary>
        /// ActiveErrorCount, the rule type and the geometry type are read-only getters that sit
        /// between the repeated FindActiveError and DelayEvents slots.
        /// </summary>
        [DispId(0x60010007)]
        int ActiveErrorCount { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        [DispId(0x60010008)]
        esriTopologyRuleType ActiveErrorRuleType { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        [DispId(0x60010009)]
        esriGeometryType ActiveErrorGeometryType { [MethodImpl(MethodImplOptions.InternalCall)] get; }
        /// <summary>
        /// IndexerName makes the compiler emit the indexer accessor as get_ActiveError instead of
        /// get_Item. It is reached in C# as ext[index].
        /// </summary>
        [DispId(0x6001000a), IndexerName("ActiveError")]
        ITopologyErrorFeature this[[In] int index] { [MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        [MethodImpl(MethodImplOptions.InternalCall)]
        void DelayEvents([In] bool delay);
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        ISymbol get_ErrorSymbol([In] esriGeometryType geomType);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_ErrorSymbol([In] esriGeometryType geomType, [In, MarshalAs(UnmanagedType.Interface)] ISymbol Symbol);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TopologySelectionChanged();
        [MethodImpl(MethodImplOptions.InternalCall)]
        [return: MarshalAs(UnmanagedType.Interface)]
        ISymbol get_TopologySymbol([In] esriTopologyElementSymbol whichType);
        [MethodImpl(MethodImplOptions.InternalCall)]
        void set_TopologySymbol([In] esriTopologyElementSymbol whichType, [In, MarshalAs(UnmanagedType.Interface)] ISymbol Symbol);
        /// <summary>
        /// TopologyGraphBuilt is the one method placed after all repeated base members, in the last
        /// slot of the interface.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        void TopologyGraphBuilt();
    }
}
