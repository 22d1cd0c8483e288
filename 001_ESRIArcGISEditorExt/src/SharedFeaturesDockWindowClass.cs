/*
 * Declares a native COM dockable window for managed use, with all members as extern stubs
 * forwarded to the COM object. IDockableWindowDef covers OnCreate with a hook, OnDestroy, the
 * child window handle, name, caption and user data. IDockableWindowImageDef supplies a bitmap
 * handle, and IDockableWindowInitialPlacement supplies height, width, dock position and a
 * neighbour. Every property is read-only.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("E7BBCC4D-C406-437C-B61A-D1CCE756CCBA")]
	public class SharedFeaturesDockWindowClass : SharedFeaturesDockWindow, ESRI.ArcGIS.Framework.IDockableWindowDef, ESRI.ArcGIS.Framework.IDockableWindowImageDef, ESRI.ArcGIS.Framework.IDockableWindowInitialPlacement
	{
		/// <summary>
		/// The hook is marshalled as IDispatch, so whatever object is passed must expose that
		/// interface.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void OnCreate([In, MarshalAs(UnmanagedType.IDispatch)] object hook);

		/// <summary>
		/// Window handles arrive as a plain int tagged with the OLE_HANDLE alias rather than as
		/// IntPtr.
		/// </summary>
		public virtual extern int ChildHWND
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: ComAliasName("esriSystem.OLE_HANDLE")]
			get;
		}

		public virtual extern string Name
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		public virtual extern string Caption
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
		}

		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void OnDestroy();

		public virtual extern object UserData
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.Struct)]
			get;
		}

		public virtual extern int Bitmap
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: ComAliasName("esriSystem.OLE_HANDLE")]
			get;
		}

		public virtual extern int Height
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		public virtual extern int Width
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		public virtual extern ESRI.ArcGIS.Framework.esriDockFlags DockPosition
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			get;
		}

		/// <summary>
		/// The neighbour is given as a UID object rather than as a window reference.
		/// </summary>
		public virtual extern ESRI.ArcGIS.esriSystem.UID Neighbor
		{
			[MethodImpl(MethodImplOptions.InternalCall)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

	}

}
