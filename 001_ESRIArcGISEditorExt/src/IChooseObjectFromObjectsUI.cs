/*
 * Declares an IUnknown-based COM interface with a modal call that takes a parent window handle and
 * a call that takes a geodatabase object.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS;

namespace ESRI.ArcGIS.EditorExt
{
	#region IChooseObjectFromObjectsUI
	[
		ComImport,
		Guid( "05834BB4-988B-4544-A458-31873721A743" ),
		InterfaceType( ComInterfaceType.InterfaceIsIUnknown ),
		TypeLibType( TypeLibTypeFlags.FOleAutomation )
	]
	public interface IChooseObjectFromObjectsUI
	{
        void DoModal([In, ComAliasName("esriSystem.OLE_HANDLE")] int parentWindow);
        /// <summary>
        /// The ref parameter lets the callee replace the object reference held by the caller.
        /// </summary>
        void Object([In, MarshalAs(UnmanagedType.Interface)] ref ESRI.ArcGIS.Geodatabase.IObject ppObject);
	}
	#endregion
}
