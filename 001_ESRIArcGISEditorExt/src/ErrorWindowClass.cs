using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.esriSystem;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	/// <summary>
	/// Wrapper for the native topology error window. It serves as a dockable window definition,
	/// receives topology extension events and handles accelerators.
	/// </summary>
	[ComImport, Guid("AC46285F-898A-4BED-BB04-FE1933C974ED"), ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class ErrorWindowClass : ErrorWindow, IDockableWindowDef, IDockableWindowImageDef, IDockableWindowInitialPlacement, ITopologyExtensionEvents, IAcceleratorHook
	{
		[DispId(1610612736), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnCreate([In][MarshalAs(UnmanagedType.IDispatch)] object hook);
		/// <summary>
		/// The returned int is a native window handle. It stays valid only while the native window
		/// exists, which ends at OnDestroy.
		/// </summary>
		[DispId(1610612741), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: ComAliasName("esriSystem.OLE_HANDLE")]
		public virtual extern int get_ChildHWND();
		/// <summary>
		/// This DispId differs in range from its neighbours. The value must match the type library
		/// entry, so keep it as it is.
		/// </summary>
		[DispId(1456), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_Name();
		[DispId(1610612738), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_Caption();
		[DispId(1610612739), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnDestroy();
		[DispId(1610612740), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Struct)]
		public virtual extern object get_UserData();
		/// <summary>
		/// The bitmap is returned as a native handle, not as a managed image.
		/// </summary>
		[DispId(1610612742), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: ComAliasName("esriSystem.OLE_HANDLE")]
		public virtual extern int get_Bitmap();
		[DispId(1610612743), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern int get_Height();
		[DispId(1610612744), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern int get_Width();
		[DispId(1610612745), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern esriDockFlags get_DockPosition();
		[DispId(1610612746), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern UID get_Neighbor();
		[DispId(1610612748), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnValidate();
		/// <summary>
		/// The methods from here to OnTopologySelectionChanged are event callbacks that the
		/// topology extension raises. Add-ins normally do not call them directly.
		/// </summary>
		[DispId(1610678272), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnCurrentTopologyChanged();
		[DispId(1610678273), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnActiveErrorsChanged([In] esriTEEventHint hint);
		[DispId(1610678274), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnErrorDeleted([In][MarshalAs(UnmanagedType.Interface)] ITopologyErrorFeature topologyError);
		[DispId(1610678275), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnTopologySelectionChanged();
		/// <summary>
		/// vkey is a virtual-key code. The bool result reports whether the window handled the key.
		/// </summary>
		[DispId(1610743809), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern bool CheckAccelerator([In] int vkey);
	}
}
