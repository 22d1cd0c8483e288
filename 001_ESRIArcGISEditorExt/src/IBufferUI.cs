/*
 * Declares an IUnknown-based COM interface with a single method.
 */
using System;
using System.Runtime.InteropServices;


namespace ESRI.ArcGIS.EditorExt
{
	#region IBufferUI Interface
	[ 
		ComImport,
		Guid("098F95E7-7B5A-11D2-A084-0000F8775BF9"),
		InterfaceType( ComInterfaceType.InterfaceIsIUnknown ),
		TypeLibType( TypeLibTypeFlags.FOleAutomation )
	] 
	public interface IBufferUI
	{
		/// <summary>
		/// Receives the parent window as an OLE_HANDLE, marshalled as a 32-bit int, and returns
		/// nothing.
		/// </summary>
		void DoModal( [In, ComAliasName( "esriSystem.OLE_HANDLE" )] int parentWindow );
	}
	#endregion

}
