/*
 * Declares an IUnknown-based COM interface that adds, reads by integer index and deletes control
 * points, each held as a BSTR string ID together with a WKSPoint coordinate.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.EditorExt
{
	#region IControlPointContainer
	[
		ComImport,
		Guid( "16120671-9828-463E-97A4-591375EA85C0" ),
		InterfaceType( ComInterfaceType.InterfaceIsIUnknown ),
		TypeLibType( TypeLibTypeFlags.FOleAutomation )
	]
	public interface IControlPointContainer
	{
		void AddControlPoint( [In, MarshalAs( UnmanagedType.BStr )] string ID, [In, ComAliasName( "esriSystem.WKSPoint" )] ref WKSPoint point );
		/// <summary>
		/// Hands back both the ID and the point through out parameters for the given index.
		/// </summary>
		void GetControlPoint( [In] int index, [Out, MarshalAs( UnmanagedType.BStr )] out string ID, [Out, ComAliasName( "esriSystem.WKSPoint" )] out WKSPoint point );
		void DeleteControlPoint( [In, MarshalAs( UnmanagedType.BStr )] string ID, [In, ComAliasName( "esriSystem.WKSPoint" )] ref WKSPoint point );
	}
	#endregion
}
