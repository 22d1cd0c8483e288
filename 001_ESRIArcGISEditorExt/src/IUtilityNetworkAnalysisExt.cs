/*
 * Declares the COM interfaces through which C# code calls the analysis extension and the editor
 * tools, each with its interface id. All are IUnknown-based, so members must sit in the same order
 * as the COM vtable; a reordered or dropped member makes each later call land in the wrong slot.
 * Thirteen declare no members and serve only as types to hold or cast to. ITraceTasks,
 * IElementOperation, IEditOperation, IFieldMappingUI and the two object loaders carry the calls.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Editor;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.NetworkAnalysis;

namespace ESRI.ArcGIS.EditorExt
{
	/// <summary>
	/// The utility network analysis extension as its callers hold it. Its work is reached through
	/// the INetworkAnalysisExt* interfaces and ITraceTasks on the same object.
	/// </summary>
	[ComImport, Guid("C2212972-AC9E-4CA6-879A-9607F0C40543"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IUtilityNetworkAnalysisExt
	{
	}

	/// <summary>
	/// The trace settings the analysis tools read before they solve: whether a trace returns only
	/// the elements where it ends, which elements it returns, and whether indeterminate flow is
	/// followed.
	/// </summary>
	[ComImport, Guid("F7426A95-7B64-4075-89E5-EE24A2606E1F"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface ITraceTasks
	{
		/// <summary>
		/// InternalCall with the Runtime code type means there is no C# body: the runtime routes
		/// each getter through the object's vtable. Only getters are declared, so these settings
		/// cannot be changed through this interface.
		/// </summary>
		bool TraceEnds { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

		esriFlowElements TraceFlowElements { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }

		bool TraceIndeterminateFlow { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)] get; }
	}

	/// <summary>
	/// Declared without members: such a reference can be stored, passed or cast, but calling
	/// anything first needs the members added here in vtable order.
	/// </summary>
	[ComImport, Guid("600009C2-9FD1-45B2-A530-315AD21893A0"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IUtilityNetworkAnalysisExtFlow { }

	[ComImport, Guid("CA2A1413-7CE3-48DD-9CFF-21CF388E5992"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface INetworkAnalysisExtWeights { }

	[ComImport, Guid("08F7CA49-A316-47B0-9544-55F72AD2AEDB"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface INetworkAnalysisExtResultColor { }

	[ComImport, Guid("1281C452-C364-42AE-8EFF-5AC94AFCC557"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface ITraceTaskResults { }

	[ComImport, Guid("7349FB15-8355-4A27-9165-D06D15966646"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface ITracePathTaskResults { }

	[ComImport, Guid("C13A1E4A-3452-4367-BD3A-EB93C52B5D91"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IEdgeSnapTransformationMethod { }

	[ComImport, Guid("F9FBD41A-7186-48A7-A745-B95BF5CD2EA6"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IEditorSnapping { }

	[ComImport, Guid("B0DB5856-473B-4466-A9D4-B1B8F8477483"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IGNIncrementalLoaderUIProperties { }

	[ComImport, Guid("C4711096-AF55-4FB0-84E9-22B49E6D491E"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IPiecewiseTransformationMethod { }

	[ComImport, Guid("2A8D052D-4D6E-4A99-970B-3D5549D7EB46"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IProjectiveTransformationMethod { }

	[ComImport, Guid("08758A86-D598-4324-A22D-8CE69076D744"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface ISharedFeaturesWindow { }

	[ComImport, Guid("8EF89FF2-86CA-4911-83CA-819760773F3D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface INewLinkElementOperation { }

	/// <summary>
	/// Write-only members, declared as the methods the class implements.
	/// </summary>
	[ComImport, Guid("B15784C7-792B-499C-B506-6D650316EB36"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IElementOperation
	{
		/// <summary>
		/// With no C# property declared, callers write op.set_Name(name), and the string is
		/// marshalled as a BSTR.
		/// </summary>
		void set_Name([In, MarshalAs(UnmanagedType.BStr)] string A_1);

		/// <summary>
		/// The enumeration is passed as a COM interface pointer.
		/// </summary>
		void set_Elements([In, MarshalAs(UnmanagedType.Interface)] IEnumElement A_1);
	}

	[ComImport, Guid("F8D6421C-CB8C-4730-A292-757AE09D3858"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IEditOperation
	{
		/// <summary>
		/// MenuString comes back as a BSTR, which the marshaller frees once it has been copied into
		/// a .NET string.
		/// </summary>
		string MenuString { [return: MarshalAs(UnmanagedType.BStr)] get; }

		bool CanUndo { get; }

		bool CanRedo { get; }

		void Do();

		void Undo();

		void Redo();
	}

	[ComImport, Guid("485B7E02-2E73-4D02-8775-FCAB96A08518"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IFieldMappingUI
	{
		/// <summary>
		/// parentWindow is a window handle carried as a 32-bit int under the OLE_HANDLE alias, and
		/// both names go as BSTRs.
		/// </summary>
		void DoModal([In, ComAliasName("esriSystem.OLE_HANDLE")] int parentWindow, [In, MarshalAs(UnmanagedType.BStr)] string defaultSourceName, [In, MarshalAs(UnmanagedType.BStr)] string defaultTargetName);

		void SelectedSource([In, MarshalAs(UnmanagedType.BStr)] ref string selectedSourceName);

		void SelectedTarget([In, MarshalAs(UnmanagedType.BStr)] ref string selectedTargetName);
	}

	[ComImport, Guid("599F8FF5-B3C0-4C10-9BA5-75C2690A1F23"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IObjectLoader
	{
		/// <summary>
		/// ppInvalidObjectEnum is written by the callee, so callers may pass an unassigned
		/// variable; the return value is a separate selection set.
		/// </summary>
		ISelectionSet LoadObjects(IEditor Editor, ITable inputTable, IQueryFilter inputQueryFilter, ITable outputTable, IFields OutputFields, bool setSubType, int subTypeCode, bool snapToFeatures, bool applyValidation, int flushInterval, out IEnumInvalidObject ppInvalidObjectEnum);
	}

	[ComImport, Guid("9BCCDB06-6975-4329-BBE7-AAB1F07B1B69"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
	public interface IObjectLoader2
	{
		/// <summary>
		/// LoadObjects is declared again because a ComImport interface's vtable holds only the
		/// members that interface declares itself; its signature matches IObjectLoader's, slot for
		/// slot.
		/// </summary>
		ISelectionSet LoadObjects(IEditor Editor, ITable inputTable, IQueryFilter inputQueryFilter, ITable outputTable, IFields OutputFields, bool setSubType, int subTypeCode, bool snapToFeatures, bool applyValidation, int flushInterval, out IEnumInvalidObject ppInvalidObjectEnum);

		/// <summary>
		/// Takes an IEditTemplate in place of setSubType and subTypeCode; the other arguments keep
		/// LoadObjects' kinds and order.
		/// </summary>
		ISelectionSet LoadObjectsTemplate(IEditor Editor, ITable inputTable, IQueryFilter inputQueryFilter, IEditTemplate editTemplate, ITable outputTable, IFields OutputFields, bool snapToFeatures, bool applyValidation, int flushInterval, out IEnumInvalidObject ppInvalidObjectEnum);
	}

	/// <summary>
	/// The pen gestures a tablet reports. No gesture is named in this library's code.
	/// </summary>
	public enum ESRITPCGestures
	{
	}
}
