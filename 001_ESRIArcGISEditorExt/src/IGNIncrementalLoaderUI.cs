using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	#region IGNIncrementalLoaderUI

	/// <summary>
	/// A UI to show the loading results of workspaces of source store vs targert store
	/// </summary>
	[
	ComImport,
	Guid("82F4A994-B2BC-4F5D-9001-B4E05CC603F4"), 
	InterfaceType(ComInterfaceType.InterfaceIsIUnknown), 
	TypeLibType(TypeLibTypeFlags.FOleAutomation)
	]
	public interface IGNIncrementalLoaderUI
	{
		/// <summary>
		/// The Editor controlling entry point.
		/// </summary>
		/// <param name="Editor">An ESRI.ArcGIS.Editor.IEditor.</param>
		void Editor([In, MarshalAs(UnmanagedType.Interface)] ref ESRI.ArcGIS.Editor.IEditor Editor);

		/// <summary>
		/// Shows the form.
		/// </summary>
		/// <param name="Show">Set to True to show the form, set to False to hide the form.</param>
		/// <param name="parentHWnd">the parent hWnd</param>
		void Show([In] bool Show, [In, ComAliasName("esriSystem.OLE_HANDLE")] int parentHWnd);
	}
	#endregion
}
