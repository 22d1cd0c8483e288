/*
 * Declares a native COM extension seen through ISharedFeaturesWindow and IExtension, whose
 * get_Name, Startup and Shutdown are extern stubs forwarded to the COM object; unlike the other
 * classes here it carries no TypeLibType attribute.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	[ComImport]
	[Guid("999069E3-2F7D-4D35-95D9-EA05C32B38A3")]
	[ClassInterface(ClassInterfaceType.None)]
	public class SharedFeaturesWindowClass : SharedFeaturesWindow, ISharedFeaturesWindow, ESRI.ArcGIS.esriSystem.IExtension
	{
		[MethodImpl(MethodImplOptions.InternalCall)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string get_Name();

		/// <summary>
		/// initializationData is marshalled as a VARIANT and passed by ref.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Startup([In, MarshalAs(UnmanagedType.Struct)] ref object initializationData);

		[MethodImpl(MethodImplOptions.InternalCall)]
		public virtual extern void Shutdown();
	}

}
