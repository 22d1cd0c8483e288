/*
 * Gives C# event syntax to four COM source interfaces. Each hidden _Event interface names a source
 * interface and the provider class that implements its events, so += and -= on it reach that
 * provider's add_ and remove_ methods. ComVisible(false) keeps these types out of anything
 * exported to COM.
 */
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.EditorExt
{
    /// <summary>
    /// The .NET event forms of the source interfaces. A cast of a source object to one of these
    /// makes the runtime build the named provider, which advises one sink per handler.
    /// </summary>
    [ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComEventInterface(typeof(IControlPointContainerEvents), typeof(IControlPointContainerEvents_EventProvider))]
    public interface IControlPointContainerEvents_Event
    {
        /// <summary>
        /// Handlers take the point's id and a WKSPoint by ref, matching the source interface's own
        /// method.
        /// </summary>
        event IControlPointContainerEvents_ControlPointAddedEventHandler ControlPointAdded;
        event IControlPointContainerEvents_ControlPointDeletedEventHandler ControlPointDeleted;
    }

    [ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComEventInterface(typeof(ITopologyExtensionEvents), typeof(ITopologyExtensionEvents_EventProvider))]
    public interface ITopologyExtensionEvents_Event
    {
        /// <summary>
        /// All five events belong to one provider, which holds a single connection point and a
        /// single sink list for them.
        /// </summary>
        event ITopologyExtensionEvents_OnValidateEventHandler OnValidate;
        event ITopologyExtensionEvents_OnCurrentTopologyChangedEventHandler OnCurrentTopologyChanged;
        event ITopologyExtensionEvents_OnActiveErrorsChangedEventHandler OnActiveErrorsChanged;
        event ITopologyExtensionEvents_OnErrorDeletedEventHandler OnErrorDeleted;
        event ITopologyExtensionEvents_OnTopologySelectionChangedEventHandler OnTopologySelectionChanged;
    }

    [ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComEventInterface(typeof(ITopologyExtensionEvents2), typeof(ITopologyExtensionEvents2_EventProvider))]
    public interface ITopologyExtensionEvents2_Event
    {
        /// <summary>
        /// This is a separate source interface with its own id, so its event goes through its own
        /// provider, not the one above.
        /// </summary>
        event ITopologyExtensionEvents2_OnTopologyGraphBuildEventHandler OnTopologyGraphBuild;
    }

    [ComVisible(false), TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComEventInterface(typeof(IFeatureProgress), typeof(IFeatureProgress_EventProvider))]
    public interface IFeatureProgress_Event
    {
        event IFeatureProgress_StepEventHandler Step;
    }
}
