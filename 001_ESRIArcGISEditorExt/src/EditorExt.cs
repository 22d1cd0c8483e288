/*
 * Adapts COM connection-point events to .NET event add/remove accessors for four event interfaces,
 * and every provider class follows the same pattern. A provider holds only a weak reference to the
 * COM source. The first subscription looks up the connection point for one interface ID. Each
 * subscription then advises its own sink helper and keeps the returned cookie in a list shared by
 * all events of that provider. Unsubscribing unadvises the first sink whose delegate for that
 * event equals the handler; when that sink was the last one, the provider releases the connection
 * point and drops the list, so the next subscription starts over through Init.
 */
namespace ESRI.ArcGIS.EditorExt {
	using System;
	using System.Runtime.InteropServices;
	
	internal sealed partial class IControlPointContainerEvents_EventProvider : IControlPointContainerEvents_Event, IDisposable {
		/// <summary>
		/// Held weakly, without resurrection tracking, so the provider does not keep the COM event
		/// source alive; Init reads its Target each time it runs.
		/// </summary>
		private System.WeakReference m_wkConnectionPointContainer;
		/// <summary>
		/// One sink helper per successful subscription, across both control-point events; null
		/// before the first add and again after the last sink is removed.
		/// </summary>
		private System.Collections.ArrayList m_aEventSinkHelpers;
		/// <summary>
		/// Null until Init runs and again after teardown; the add accessors test it to decide
		/// whether Init is needed.
		/// </summary>
		private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
		
		/// <summary>
		/// Resolves the connection point for this provider's event interface and starts a fresh
		/// sink list; it is called only from add accessors while the lock is held.
		/// </summary>
		private void Init() {
			System.Runtime.InteropServices.ComTypes.IConnectionPoint rcp = null;
			// Interface ID of the event interface to connect to, built from 16 bytes in Guid
			// byte-array order.
			System.Guid iid = new System.Guid (new byte[] {136, 116, 114, 31, 59, 173, 197, 74, 149, 219, 100, 128, 244, 35, 183, 142});
			((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(m_wkConnectionPointContainer.Target)).FindConnectionPoint(ref iid, out rcp);
			// Assigned only after FindConnectionPoint returns, so a failed lookup throws before
			// either field changes, and the next add tries again.
			m_ConnectionPoint = rcp;
			// Replaces any earlier list; Init runs only while m_ConnectionPoint is null, and
			// remove accessors null both fields together.
			m_aEventSinkHelpers = new System.Collections.ArrayList();
		}
		
		/// <summary>
		/// Every call advises a new sink, so adding the same handler twice yields two separate
		/// connections, each with its own cookie.
		/// </summary>
		public void add_ControlPointAdded(IControlPointContainerEvents_ControlPointAddedEventHandler A_1) {
			IControlPointContainerEvents_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				// The ref overload sets lockTaken only once the lock is held, so the finally block
				// exits only a lock that was actually acquired.
				System.Threading.Monitor.Enter(this, ref lockTaken);
				// Lazy setup: the first subscription, or the first after every sink was removed,
				// connects to the source.
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new IControlPointContainerEvents_SinkHelper ();
				cookie = 0;
				// Advise hands back the cookie that identifies this sink to the source, and
				// Unadvise needs that same cookie later, so it is stored on the sink.
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_ControlPointAddedDelegate = A_1;
				// The sink is listed only after Advise succeeded; if Advise throws, nothing is
				// recorded and the finally block still releases the lock.
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}
		
		/// <summary>
		/// Removes one matching registration: for a handler added twice, one call unadvises the
		/// first of its sinks and leaves the other connected. A handler never added, or a call
		/// while the list is null, does nothing.
		/// </summary>
		public void remove_ControlPointAdded(IControlPointContainerEvents_ControlPointAddedEventHandler A_1) {
			int lEventSinkCount;
			int I;
			IControlPointContainerEvents_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					// Captured before any removal, so the count still includes the sink about to
					// be removed; the teardown test below relies on that.
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (IControlPointContainerEvents_SinkHelper)(m_aEventSinkHelpers[I]);
						// Delegate equality matches the handler, not the sink instance; the null
						// test skips sinks whose delegate for this event was not set.
						if ((sinkHelper.m_ControlPointAddedDelegate != null) && (sinkHelper.m_ControlPointAddedDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							// A count of 1 before removal means the list is now empty. Example:
							// with two handlers, removing the first sees 2 and keeps the
							// connection; removing the second sees 1 and tears it down.
							if (lEventSinkCount <= 1) {
								// Releases the runtime callable wrapper for the connection point;
								// nulling both fields afterwards makes the next add run Init
								// again.
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							// Required: the loop bound was read before RemoveAt, so continuing
							// would index past the end of the shortened list.
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}
		
		/// <summary>
		/// Same path as the added-point subscription, but only the deleted-point delegate is set on
		/// the new sink; both events share one list and one connection point.
		/// </summary>
		public void add_ControlPointDeleted(IControlPointContainerEvents_ControlPointDeletedEventHandler A_1) {
			IControlPointContainerEvents_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new IControlPointContainerEvents_SinkHelper ();
				cookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_ControlPointDeletedDelegate = A_1;
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}
		
		/// <summary>
		/// Teardown here depends on the whole shared list, not just on deleted-point handlers.
		/// </summary>
		public void remove_ControlPointDeleted(IControlPointContainerEvents_ControlPointDeletedEventHandler A_1) {
			int lEventSinkCount;
			int I;
			IControlPointContainerEvents_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (IControlPointContainerEvents_SinkHelper)(m_aEventSinkHelpers[I]);
						if ((sinkHelper.m_ControlPointDeletedDelegate != null) && (sinkHelper.m_ControlPointDeletedDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							// Example: with one added-point and one deleted-point handler,
							// removing the deleted-point handler sees 2, so the connection stays
							// up for the other event.
							if (lEventSinkCount <= 1) {
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// Only stores a weak reference, and no connection is made until the first handler is
		/// added. The cast throws InvalidCastException when A_1 does not implement
		/// IConnectionPointContainer.
		/// </summary>
		public IControlPointContainerEvents_EventProvider (object A_1)  {
			m_wkConnectionPointContainer = new System.WeakReference (((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(A_1)), false);
		}
		
		/// <summary>
		/// Cleanup runs first; SuppressFinalize then removes this instance from the finalization
		/// queue, so the collector does not finalize it after explicit disposal.
		/// </summary>
		public void Dispose () {
			Cleanup();
			GC.SuppressFinalize(this);
		}
	}
	
	internal sealed partial class ITopologyExtensionEvents_EventProvider : ITopologyExtensionEvents_Event, IDisposable {
		private System.WeakReference m_wkConnectionPointContainer;
		/// <summary>
		/// Shared by all five topology events, so the connection point stays alive while any one of
		/// them still has a handler.
		/// </summary>
		private System.Collections.ArrayList m_aEventSinkHelpers;
		private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

		/// <summary>
		/// Same lookup as the control-point provider, but with this interface's own ID.
		/// </summary>
		private void Init() {
			System.Runtime.InteropServices.ComTypes.IConnectionPoint rcp = null;
			System.Guid iid = new System.Guid (new byte[] {165, 185, 117, 185, 119, 92, 226, 66, 167, 12, 193, 22, 164, 53, 173, 45});
			((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(m_wkConnectionPointContainer.Target)).FindConnectionPoint(ref iid, out rcp);
			m_ConnectionPoint = rcp;
			m_aEventSinkHelpers = new System.Collections.ArrayList();
		}

		/// <summary>
		/// Each handler gets its own sink and cookie, even though all five events use the same
		/// connection point, so the source holds one advise per handler.
		/// </summary>
		public void add_OnValidate(ITopologyExtensionEvents_OnValidateEventHandler A_1) {
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new ITopologyExtensionEvents_SinkHelper ();
				cookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_OnValidateDelegate = A_1;
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// Searches the whole shared list; only the first sink whose validate delegate equals A_1
		/// is removed.
		/// </summary>
		public void remove_OnValidate(ITopologyExtensionEvents_OnValidateEventHandler A_1) {
			int lEventSinkCount;
			int I;
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (ITopologyExtensionEvents_SinkHelper)(m_aEventSinkHelpers[I]);
						if ((sinkHelper.m_OnValidateDelegate != null) && (sinkHelper.m_OnValidateDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							// Example: with validate, error-deleted and active-errors handlers
							// registered, removing the validate handler sees 3 and keeps the
							// connection point for the other two.
							if (lEventSinkCount <= 1) {
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// The new sink gets only the topology-changed delegate; unset fields let removals for
		/// other events skip it.
		/// </summary>
		public void add_OnCurrentTopologyChanged(ITopologyExtensionEvents_OnCurrentTopologyChangedEventHandler A_1) {
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new ITopologyExtensionEvents_SinkHelper ();
				cookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_OnCurrentTopologyChangedDelegate = A_1;
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// Matches only on the topology-changed delegate, so a sink holding the same handler for
		/// another event is not touched.
		/// </summary>
		public void remove_OnCurrentTopologyChanged(ITopologyExtensionEvents_OnCurrentTopologyChangedEventHandler A_1) {
			int lEventSinkCount;
			int I;
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (ITopologyExtensionEvents_SinkHelper)(m_aEventSinkHelpers[I]);
						if ((sinkHelper.m_OnCurrentTopologyChangedDelegate != null) && (sinkHelper.m_OnCurrentTopologyChangedDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							// Teardown runs only when this sink was the last of any event kind in
							// the list.
							if (lEventSinkCount <= 1) {
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// If the connection point was released by an earlier removal, Init first reconnects and
		/// creates a new list.
		/// </summary>
		public void add_OnActiveErrorsChanged(ITopologyExtensionEvents_OnActiveErrorsChangedEventHandler A_1) {
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new ITopologyExtensionEvents_SinkHelper ();
				cookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_OnActiveErrorsChangedDelegate = A_1;
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// The break after the first match means that one call undoes only one of several identical
		/// subscriptions.
		/// </summary>
		public void remove_OnActiveErrorsChanged(ITopologyExtensionEvents_OnActiveErrorsChangedEventHandler A_1) {
			int lEventSinkCount;
			int I;
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (ITopologyExtensionEvents_SinkHelper)(m_aEventSinkHelpers[I]);
						if ((sinkHelper.m_OnActiveErrorsChangedDelegate != null) && (sinkHelper.m_OnActiveErrorsChangedDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (lEventSinkCount <= 1) {
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// The cookie is copied onto the sink before it is listed, so any later removal can
		/// unadvise it.
		/// </summary>
		public void add_OnErrorDeleted(ITopologyExtensionEvents_OnErrorDeletedEventHandler A_1) {
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new ITopologyExtensionEvents_SinkHelper ();
				cookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_OnErrorDeletedDelegate = A_1;
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// A null list, meaning nothing is subscribed, makes this a no-op instead of a failure.
		/// </summary>
		public void remove_OnErrorDeleted(ITopologyExtensionEvents_OnErrorDeletedEventHandler A_1) {
			int lEventSinkCount;
			int I;
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (ITopologyExtensionEvents_SinkHelper)(m_aEventSinkHelpers[I]);
						if ((sinkHelper.m_OnErrorDeletedDelegate != null) && (sinkHelper.m_OnErrorDeletedDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (lEventSinkCount <= 1) {
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// Like the other topology subscriptions, it holds the lock across Init, Advise and the
		/// list update, so concurrent adds cannot both run Init.
		/// </summary>
		public void add_OnTopologySelectionChanged(ITopologyExtensionEvents_OnTopologySelectionChangedEventHandler A_1) {
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new ITopologyExtensionEvents_SinkHelper ();
				cookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_OnTopologySelectionChangedDelegate = A_1;
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// The lock also covers Unadvise and the release, so a concurrent add cannot reuse a
		/// connection point that is being released.
		/// </summary>
		public void remove_OnTopologySelectionChanged(ITopologyExtensionEvents_OnTopologySelectionChangedEventHandler A_1) {
			int lEventSinkCount;
			int I;
			ITopologyExtensionEvents_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (ITopologyExtensionEvents_SinkHelper)(m_aEventSinkHelpers[I]);
						if ((sinkHelper.m_OnTopologySelectionChangedDelegate != null) && (sinkHelper.m_OnTopologySelectionChangedDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							if (lEventSinkCount <= 1) {
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// Only the weak reference is kept here; the first add performs the connection-point
		/// lookup.
		/// </summary>
		public ITopologyExtensionEvents_EventProvider (object A_1)  {
			m_wkConnectionPointContainer = new System.WeakReference (((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(A_1)), false);
		}
		
		/// <summary>
		/// Calls Cleanup and then opts this instance out of finalization.
		/// </summary>
		public void Dispose () {
			Cleanup();
			GC.SuppressFinalize(this);
		}
	}
	
	internal sealed partial class ITopologyExtensionEvents2_EventProvider : ITopologyExtensionEvents2_Event, IDisposable {
		/// <summary>
		/// Same weak ownership as the other providers; the list here only ever holds graph-build
		/// sinks.
		/// </summary>
		private System.WeakReference m_wkConnectionPointContainer;
		private System.Collections.ArrayList m_aEventSinkHelpers;
		private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

		private void Init() {
			System.Runtime.InteropServices.ComTypes.IConnectionPoint rcp = null;
			// Interface ID for the second topology event interface, taken as a byte array in Guid
			// order.
			System.Guid iid = new System.Guid (new byte[] {184, 44, 100, 26, 82, 47, 121, 78, 162, 12, 9, 168, 105, 167, 142, 14});
			((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(m_wkConnectionPointContainer.Target)).FindConnectionPoint(ref iid, out rcp);
			m_ConnectionPoint = rcp;
			m_aEventSinkHelpers = new System.Collections.ArrayList();
		}

		/// <summary>
		/// With one event on this provider, duplicate subscriptions are the only way the list grows
		/// past one sink.
		/// </summary>
		public void add_OnTopologyGraphBuild(ITopologyExtensionEvents2_OnTopologyGraphBuildEventHandler A_1) {
			ITopologyExtensionEvents2_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new ITopologyExtensionEvents2_SinkHelper ();
				cookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_OnTopologyGraphBuildDelegate = A_1;
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		public void remove_OnTopologyGraphBuild(ITopologyExtensionEvents2_OnTopologyGraphBuildEventHandler A_1) {
			int lEventSinkCount;
			int I;
			ITopologyExtensionEvents2_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (ITopologyExtensionEvents2_SinkHelper)(m_aEventSinkHelpers[I]);
						if ((sinkHelper.m_OnTopologyGraphBuildDelegate != null) && (sinkHelper.m_OnTopologyGraphBuildDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							// Example: the same handler added twice gives two sinks; the first
							// removal sees 2 and keeps the connection, and the second sees 1 and
							// releases it.
							if (lEventSinkCount <= 1) {
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// The cast fails with InvalidCastException when A_1 is not a connection-point container.
		/// </summary>
		public ITopologyExtensionEvents2_EventProvider (object A_1)  {
			m_wkConnectionPointContainer = new System.WeakReference (((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(A_1)), false);
		}
		
		/// <summary>
		/// Disposal goes through Cleanup, then suppresses finalization.
		/// </summary>
		public void Dispose () {
			Cleanup();
			GC.SuppressFinalize(this);
		}
	}
	
	internal sealed partial class IFeatureProgress_EventProvider : IFeatureProgress_Event, IDisposable {
		private System.WeakReference m_wkConnectionPointContainer;
		private System.Collections.ArrayList m_aEventSinkHelpers;
		private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;

		private void Init() {
			System.Runtime.InteropServices.ComTypes.IConnectionPoint rcp = null;
			// Interface ID for the progress events; a different value would look up a different
			// connection point or make the lookup fail.
			System.Guid iid = new System.Guid (new byte[] {221, 182, 211, 41, 23, 57, 210, 17, 170, 223, 0, 192, 79, 163, 60, 32});
			((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(m_wkConnectionPointContainer.Target)).FindConnectionPoint(ref iid, out rcp);
			m_ConnectionPoint = rcp;
			m_aEventSinkHelpers = new System.Collections.ArrayList();
		}

		/// <summary>
		/// After a full teardown this re-enters Init, so each subscribe and unsubscribe cycle
		/// reconnects to the source.
		/// </summary>
		public void add_Step(IFeatureProgress_StepEventHandler A_1) {
			IFeatureProgress_SinkHelper sinkHelper;
			int cookie;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_ConnectionPoint == null) Init();
				sinkHelper = new IFeatureProgress_SinkHelper ();
				cookie = 0;
				m_ConnectionPoint.Advise(sinkHelper, out cookie);
				sinkHelper.m_dwCookie = cookie;
				sinkHelper.m_StepDelegate = A_1;
				m_aEventSinkHelpers.Add (sinkHelper);
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// Removing the last Step handler releases the connection point; removing a handler that is
		/// not registered leaves everything unchanged.
		/// </summary>
		public void remove_Step(IFeatureProgress_StepEventHandler A_1) {
			int lEventSinkCount;
			int I;
			IFeatureProgress_SinkHelper sinkHelper;
			bool lockTaken = false;
			try {
				System.Threading.Monitor.Enter(this, ref lockTaken);
				if (m_aEventSinkHelpers != null) {
					lEventSinkCount = m_aEventSinkHelpers.Count;
					for (I = 0; I < lEventSinkCount; I++) {
						sinkHelper = (IFeatureProgress_SinkHelper)(m_aEventSinkHelpers[I]);
						if ((sinkHelper.m_StepDelegate != null) && (sinkHelper.m_StepDelegate.Equals(A_1))) {
							m_aEventSinkHelpers.RemoveAt(I);
							m_ConnectionPoint.Unadvise(sinkHelper.m_dwCookie);
							// Count 1 before removal means this provider now has no sinks, so the
							// connection point and the list are dropped together.
							if (lEventSinkCount <= 1) {
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
							}
							break;
						}
					}
				}
			}
			finally { if (lockTaken) System.Threading.Monitor.Exit(this); }
		}

		/// <summary>
		/// Stores the source weakly; nothing is advised until a Step handler is added.
		/// </summary>
		public IFeatureProgress_EventProvider (object A_1)  {
			m_wkConnectionPointContainer = new System.WeakReference (((System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)(A_1)), false);
		}
		
		/// <summary>
		/// Runs Cleanup, then suppresses finalization for this instance.
		/// </summary>
		public void Dispose () {
			Cleanup();
			GC.SuppressFinalize(this);
		}
	}
}
