/*
 * Wraps a native loop-finding trace task: OnCreate binds it to the utility network analysis
 * extension, and OnTraceExecution runs the trace, whose outcome is read through ITraceTaskResults.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	[ComImport, ClassInterface(ClassInterfaceType.None), Guid("689C608D-B971-11d2-BABD-00C04FA33C20"), TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class FindLoopsTaskClass : ITraceTask, FindLoopsTask, ITraceTaskResults
	{
		[DispId(1342308352), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnCreate([In][MarshalAs(UnmanagedType.Interface)] IUtilityNetworkAnalysisExt utilityNetworkAnalysis);
		/// <summary>
		/// Runs the trace against the extension passed to OnCreate, so OnCreate comes first.
		/// </summary>
		[DispId(1342308356), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnTraceExecution();
	}
}
