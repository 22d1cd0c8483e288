/*
 * Wraps a native accumulation trace task: OnCreate binds it to the utility network analysis
 * extension it runs in, and OnTraceExecution runs the trace, whose results are read through the
 * task-results and path-results interfaces.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
namespace ESRI.ArcGIS.EditorExt
{
	[ComImport, Guid("E23CF7CA-F057-11D3-A65B-0008C7D3BBFA"), ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class FindAccumulationTaskClass : ITraceTask, FindAccumulationTask, ITraceTaskResults, ITracePathTaskResults
	{
		[DispId(1342308352), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnCreate([In][MarshalAs(UnmanagedType.Interface)] IUtilityNetworkAnalysisExt utilityNetworkAnalysis);
		/// <summary>
		/// Shares its dispatch ids with every other trace task wrapper, since both members come
		/// from ITraceTask.
		/// </summary>
		[DispId(1342308356), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType = MethodCodeType.Runtime)]
		public virtual extern void OnTraceExecution();
	}
}
