/*
 * Wraps a native upstream path trace task: OnCreate binds it to the utility network analysis
 * extension, and OnTraceExecution runs the trace, whose results are read through the task-results
 * and path-results interfaces.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	[ComImport, ClassInterface(ClassInterfaceType.None), Guid("B5414B3A-EFBE-11d3-A65B-0008C7D3BBFA"), TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class FindPathUpstreamTaskClass : ITraceTask, FindPathUpstreamTask, ITraceTaskResults, ITracePathTaskResults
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
