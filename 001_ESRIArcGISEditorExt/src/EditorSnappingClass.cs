/*
 * Wraps the native editor snapping extension as a COM class: the framework calls Startup with its
 * initialization data when it loads the extension, calls Shutdown when it unloads it, and reads
 * the extension name from get_Name.
 */
using ESRI.ArcGIS.esriSystem;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	[ComImport, Guid("810F5661-29A6-42C4-BD24-02E300629C36"), ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class EditorSnappingClass : IEditorSnapping, EditorSnapping, IExtension
	{
		[DispId(1610940416), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_Name();
		/// <summary>
		/// initializationData is marshaled as a VARIANT by ref, so the native side may replace it.
		/// </summary>
		[DispId(1610940417), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void Startup([In][Out][MarshalAs(UnmanagedType.Struct)] ref object initializationData);
		[DispId(1610940418), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void Shutdown();
	}
}
