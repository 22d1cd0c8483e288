using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.EditorExt
{
    /// <summary>
    /// Source interface of the control point container. Its id is the one the event provider
    /// asks the container for.
    /// </summary>
    [ComImport]
    [Guid("1F727488-AD3B-4AC5-95DB-6480F423B78E")]
    [TypeLibType(TypeLibTypeFlags.FOleAutomation)]
    [InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IControlPointContainerEvents
    {
        void ControlPointAdded([In, MarshalAs(UnmanagedType.BStr)] string ID, [In, Out] ref WKSPoint point);

        void ControlPointDeleted([In, MarshalAs(UnmanagedType.BStr)] string ID, [In, Out] ref WKSPoint point);
    }

    [ComVisible(false)]
    public delegate void IControlPointContainerEvents_ControlPointAddedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string ID, [In, Out] ref WKSPoint point);

    [ComVisible(false)]
    public delegate void IControlPointContainerEvents_ControlPointDeletedEventHandler([In, MarshalAs(UnmanagedType.BStr)] string ID, [In, Out] ref WKSPoint point);
}
