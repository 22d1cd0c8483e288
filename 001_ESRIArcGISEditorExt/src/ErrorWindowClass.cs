/*
 * Wraps a native dockable window that reacts to topology editing. The framework calls OnCreate
 * with its hook, reads the definition and placement properties to build and dock the window, and
 * calls OnDestroy when it is torn down. While the window exists, the topology extension pushes
 * changes in the current topology, active errors, deleted errors and selection to it, and
 * keystrokes are offered to it as accelerators. Every member is an extern that forwards to the
 * native object.
 */
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	[ComImport, Guid("AC46285F-898A-4BED-BB04-FE1933C974ED"), ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class ErrorWindowClass : ErrorWindow, IDockableWindowDef, IDockableWindowImageDef, IDockableWindowInitialPlacement, ITopologyExtensionEvents, IAcceleratorHook
	{
		/// <summary>
		/// The hook arrives as IDispatch, so the native side resolves which application object it
		/// is at run time.
		/// </summary>
		[DispId(1610612736), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnCreate([In][MarshalAs(UnmanagedType.IDispatch)] object hook);
		/// <summary>
		/// The window handle travels as a 32-bit OLE_HANDLE int rather than an IntPtr.
		/// </summary>
		[DispId(1610612741)]
		public virtual extern int ChildHWND { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: ComAliasName("esriSystem.OLE_HANDLE")] get; }
		[DispId(1456)]
		public virtual extern string Name { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		[DispId(1610612738)]
		public virtual extern string Caption { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.BStr)] get; }
		[DispId(1610612739), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnDestroy();
		[DispId(1610612740)]
		public virtual extern object UserData { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.Struct)] get; }
		/// <summary>
		/// A bitmap handle, passed the same 32-bit way as ChildHWND.
		/// </summary>
		[DispId(1610612742)]
		public virtual extern int Bitmap { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: ComAliasName("esriSystem.OLE_HANDLE")] get; }
		/// <summary>
		/// Height and Width come from IDockableWindowInitialPlacement and so apply to the window's
		/// first placement.
		/// </summary>
		[DispId(1610612743)]
		public virtual extern int Height { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		[DispId(1610612744)]
		public virtual extern int Width { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		[DispId(1610612745)]
		public virtual extern esriDockFlags DockPosition { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] get; }
		/// <summary>
		/// Identifies the window that DockPosition is measured against.
		/// </summary>
		[DispId(1610612746)]
		public virtual extern UID Neighbor { [MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)] [return: MarshalAs(UnmanagedType.Interface)] get; }
		[DispId(1610612748), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnValidate();
		[DispId(1610678272), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnCurrentTopologyChanged();
		/// <summary>
		/// The hint tells the window which kind of change to the active errors occurred.
		/// </summary>
		[DispId(1610678273), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnActiveErrorsChanged([In] esriTEEventHint hint);
		/// <summary>
		/// Receives the error feature that was removed, so the window can drop it from what it
		/// shows.
		/// </summary>
		[DispId(1610678274), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnErrorDeleted([In][MarshalAs(UnmanagedType.Interface)] ITopologyErrorFeature topologyError);
		[DispId(1610678275), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnTopologySelectionChanged();
		/// <summary>
		/// vkey is a Windows virtual-key code; a true return tells the framework the key was
		/// consumed.
		/// </summary>
		[DispId(1610743809), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern bool CheckAccelerator([In] int vkey);
	}
}
