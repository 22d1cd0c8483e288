/*
 * Relays five topology extension notifications to separate delegates, one field per event:
 * validation, a change of current topology, a change of active errors, error deletion and a change
 * of topology selection. The constructor leaves every delegate null, so each event is received and
 * dropped until a caller assigns the matching field. Events that carry data pass it straight
 * through, an esriTEEventHint for active error changes and an ITopologyErrorFeature for deletions.
 */
namespace ESRI.ArcGIS.EditorExt
{
    using ESRI.ArcGIS.Geodatabase;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class ITopologyExtensionEvents_SinkHelper : ITopologyExtensionEvents
    {
        public ITopologyExtensionEvents_OnValidateEventHandler m_OnValidateDelegate;
        public ITopologyExtensionEvents_OnCurrentTopologyChangedEventHandler m_OnCurrentTopologyChangedDelegate;
        public ITopologyExtensionEvents_OnActiveErrorsChangedEventHandler m_OnActiveErrorsChangedDelegate;
        public ITopologyExtensionEvents_OnErrorDeletedEventHandler m_OnErrorDeletedDelegate;
        public ITopologyExtensionEvents_OnTopologySelectionChangedEventHandler m_OnTopologySelectionChangedDelegate;
        /// <summary>
        /// Starts at zero; none of the event methods read it.
        /// </summary>
        public int m_dwCookie;

        internal ITopologyExtensionEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnValidateDelegate = null;
            this.m_OnCurrentTopologyChangedDelegate = null;
            this.m_OnActiveErrorsChangedDelegate = null;
            this.m_OnErrorDeletedDelegate = null;
            this.m_OnTopologySelectionChangedDelegate = null;
        }

        public void OnActiveErrorsChanged(esriTEEventHint A_1)
        {
            if (this.m_OnActiveErrorsChangedDelegate != null)
            {
                // The hint is passed on as received, without being inspected.
                this.m_OnActiveErrorsChangedDelegate(A_1);
            }
        }

        public void OnCurrentTopologyChanged()
        {
            if (this.m_OnCurrentTopologyChangedDelegate != null)
            {
                this.m_OnCurrentTopologyChangedDelegate();
            }
        }

        public void OnErrorDeleted(ITopologyErrorFeature A_1)
        {
            if (this.m_OnErrorDeletedDelegate != null)
            {
                // The handler receives a reference to the same error feature object, and this
                // helper stores no reference to it.
                this.m_OnErrorDeletedDelegate(A_1);
            }
        }

        public void OnTopologySelectionChanged()
        {
            if (this.m_OnTopologySelectionChangedDelegate != null)
            {
                this.m_OnTopologySelectionChangedDelegate();
            }
        }

        public void OnValidate()
        {
            if (this.m_OnValidateDelegate != null)
            {
                this.m_OnValidateDelegate();
            }
        }
    }
}
