/*
 * Forwards the control point added and deleted notifications it receives through
 * IControlPointContainerEvents to whichever delegate has been assigned for each one, and does
 * nothing for an event whose delegate is null.
 */
namespace ESRI.ArcGIS.EditorExt
{
    using System.Runtime.InteropServices;
    using ESRI.ArcGIS.esriSystem;

    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class IControlPointContainerEvents_SinkHelper : IControlPointContainerEvents
    {
        public IControlPointContainerEvents_ControlPointAddedEventHandler m_ControlPointAddedDelegate;
        public IControlPointContainerEvents_ControlPointDeletedEventHandler m_ControlPointDeletedDelegate;
        /// <summary>
        /// Set to zero by the constructor; no member of this class reads or changes it.
        /// </summary>
        public int m_dwCookie;

        internal IControlPointContainerEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_ControlPointAddedDelegate = null;
            this.m_ControlPointDeletedDelegate = null;
        }

        public void ControlPointAdded(string A_1, ref WKSPoint A_2)
        {
            if (this.m_ControlPointAddedDelegate != null)
            {
                // A_2 is passed by reference, so any change the handler makes to the point reaches
                // the code that called ControlPointAdded.
                this.m_ControlPointAddedDelegate(A_1, ref A_2);
            }
        }

        public void ControlPointDeleted(string A_1, ref WKSPoint A_2)
        {
            if (this.m_ControlPointDeletedDelegate != null)
            {
                this.m_ControlPointDeletedDelegate(A_1, ref A_2);
            }
        }
    }
}
