/*
 * Wraps a native modal dialog for choosing a source and a target by name: DoModal shows it over
 * the given parent window, starting from the two default names, and SelectedSource and
 * SelectedTarget then write the chosen names back into their ref string arguments.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	[ComImport, ClassInterface(ClassInterfaceType.None), Guid("310C81DE-7BE5-48FC-8FAD-0B70457BCD51"), TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class FieldMappingUIClass : IFieldMappingUI, FieldMappingUI
	{
		/// <summary>
		/// parentWindow is a window handle passed as a 32-bit OLE_HANDLE int.
		/// </summary>
		[DispId(1610612736), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void DoModal([In][ComAliasName("esriSystem.OLE_HANDLE")] int parentWindow, [In][MarshalAs(UnmanagedType.BStr)] string defaultSourceName, [In][MarshalAs(UnmanagedType.BStr)] string defaultTargetName);
		/// <summary>
		/// The result comes back through the ref argument, not a return value, so pass a variable.
		/// </summary>
		[DispId(1610612737), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void SelectedSource([In][MarshalAs(UnmanagedType.BStr)] ref string selectedSourceName);
		[DispId(1610612738), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void SelectedTarget([In][MarshalAs(UnmanagedType.BStr)] ref string selectedTargetName);
	}
}
