/*
 * Finishes the four event provider classes. Each maps its _Event interface's events onto its add_
 * and remove_ methods, and each finalizer passes its connection point, its list of sink helpers
 * and a cookie reader to one shared Release routine. Release takes the two fields by ref so it can
 * clear them in the provider itself, and it locks the provider while it works.
 */
namespace ESRI.ArcGIS.EditorExt {
	using System;
	using System.Collections;
	using System.Runtime.InteropServices;
	using System.Runtime.InteropServices.ComTypes;

	/// <summary>
	/// The cleanup the providers run when disposed or finalized: every sink still advised is
	/// unadvised by its cookie, the connection point is released, and both fields are cleared so a
	/// later add starts over through Init. Failures are swallowed, as a finalizer must not throw.
	/// </summary>
	internal static class EventProviderCleanup {
		/// <summary>
		/// cookie turns one entry of sinks into the value Advise returned for it, which is what
		/// Unadvise needs; each provider passes a lambda for its own sink helper type.
		/// </summary>
		internal static void Release(object provider, ref IConnectionPoint connectionPoint, ref ArrayList sinks, Func<object, int> cookie) {
			lock (provider) {
				try {
					if (connectionPoint != null) {
						// Every sink is unadvised while the connection point is still held, and
						// only then is the point itself let go.
						foreach (object sink in sinks) connectionPoint.Unadvise(cookie(sink));
						// ReleaseComObject drops the reference that the runtime wrapper holds on
						// the connection point.
						Marshal.ReleaseComObject(connectionPoint);
					}
				}
				catch (Exception) { }
				connectionPoint = null;
				sinks = null;
			}
		}
	}

	internal sealed partial class IControlPointContainerEvents_EventProvider {
		/// <summary>
		/// Explicit implementations: these events are reached only through an
		/// IControlPointContainerEvents_Event reference, and each accessor passes the delegate on
		/// unchanged.
		/// </summary>
		event IControlPointContainerEvents_ControlPointAddedEventHandler IControlPointContainerEvents_Event.ControlPointAdded { add { add_ControlPointAdded(value); } remove { remove_ControlPointAdded(value); } }
		event IControlPointContainerEvents_ControlPointDeletedEventHandler IControlPointContainerEvents_Event.ControlPointDeleted { add { add_ControlPointDeleted(value); } remove { remove_ControlPointDeleted(value); } }

		/// <summary>
		/// Runs when the garbage collector finalizes the provider, on the finalizer thread, not on
		/// the thread that added the handlers.
		/// </summary>
		~IControlPointContainerEvents_EventProvider() { Cleanup(); }

		private void Cleanup() {
			EventProviderCleanup.Release(this, ref m_ConnectionPoint, ref m_aEventSinkHelpers, s => ((IControlPointContainerEvents_SinkHelper)s).m_dwCookie);
		}
	}

	internal sealed partial class ITopologyExtensionEvents_EventProvider {
		event ITopologyExtensionEvents_OnValidateEventHandler ITopologyExtensionEvents_Event.OnValidate { add { add_OnValidate(value); } remove { remove_OnValidate(value); } }
		event ITopologyExtensionEvents_OnCurrentTopologyChangedEventHandler ITopologyExtensionEvents_Event.OnCurrentTopologyChanged { add { add_OnCurrentTopologyChanged(value); } remove { remove_OnCurrentTopologyChanged(value); } }
		event ITopologyExtensionEvents_OnActiveErrorsChangedEventHandler ITopologyExtensionEvents_Event.OnActiveErrorsChanged { add { add_OnActiveErrorsChanged(value); } remove { remove_OnActiveErrorsChanged(value); } }
		event ITopologyExtensionEvents_OnErrorDeletedEventHandler ITopologyExtensionEvents_Event.OnErrorDeleted { add { add_OnErrorDeleted(value); } remove { remove_OnErrorDeleted(value); } }
		event ITopologyExtensionEvents_OnTopologySelectionChangedEventHandler ITopologyExtensionEvents_Event.OnTopologySelectionChanged { add { add_OnTopologySelectionChanged(value); } remove { remove_OnTopologySelectionChanged(value); } }

		~ITopologyExtensionEvents_EventProvider() { Cleanup(); }

		private void Cleanup() {
			EventProviderCleanup.Release(this, ref m_ConnectionPoint, ref m_aEventSinkHelpers, s => ((ITopologyExtensionEvents_SinkHelper)s).m_dwCookie);
		}
	}

	internal sealed partial class ITopologyExtensionEvents2_EventProvider {
		event ITopologyExtensionEvents2_OnTopologyGraphBuildEventHandler ITopologyExtensionEvents2_Event.OnTopologyGraphBuild { add { add_OnTopologyGraphBuild(value); } remove { remove_OnTopologyGraphBuild(value); } }

		~ITopologyExtensionEvents2_EventProvider() { Cleanup(); }

		private void Cleanup() {
			EventProviderCleanup.Release(this, ref m_ConnectionPoint, ref m_aEventSinkHelpers, s => ((ITopologyExtensionEvents2_SinkHelper)s).m_dwCookie);
		}
	}

	internal sealed partial class IFeatureProgress_EventProvider {
		event IFeatureProgress_StepEventHandler IFeatureProgress_Event.Step { add { add_Step(value); } remove { remove_Step(value); } }

		~IFeatureProgress_EventProvider() { Cleanup(); }

		private void Cleanup() {
			EventProviderCleanup.Release(this, ref m_ConnectionPoint, ref m_aEventSinkHelpers, s => ((IFeatureProgress_SinkHelper)s).m_dwCookie);
		}
	}
}
