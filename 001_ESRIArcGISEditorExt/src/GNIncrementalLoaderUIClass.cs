using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{

	#region GNIncrementalLoaderUIClass

	/// <summary>
	/// A coclass that provides all of the ESRI.ArcGIS.EditorExt.IGNIncrementalLoaderUI methods. 
	/// A UI to show the loading results of workspaces of source store vs target store
	/// </summary>
	[
		ComImport,
		Guid("F1543B84-6A4C-4494-886A-2325CD5AFD74"),
		ClassInterface(ClassInterfaceType.None),
		TypeLibType(TypeLibTypeFlags.FCanCreate)
	]
	public class GNIncrementalLoaderUIClass : ESRI.ArcGIS.EditorExt.GNIncrementalLoaderUI, IGNIncrementalLoaderUI, IGNIncrementalLoaderUIProperties
	{
		/// <summary>
		/// The Editor controlling entry point.
		/// </summary>
		/// <param name="Editor">An ESRI.ArcGIS.Editor.IEditor.</param>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Editor ( [In, MarshalAs(UnmanagedType.Interface)] ref ESRI.ArcGIS.Editor.IEditor Editor );

		/// <summary>
		/// Shows the form.
		/// </summary>
		/// <param name="Show">Set to True to show the form, set to False to hide the form.</param>
		/// <param name="parentHWnd">The parent hWnd</param>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Show ( [In] bool Show, [In, ComAliasName("esriSystem.OLE_HANDLE")] int parentHWnd );
	}
	#endregion
}
