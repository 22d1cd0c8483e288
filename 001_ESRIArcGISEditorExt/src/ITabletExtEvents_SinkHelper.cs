/*
 * Relays the start, stop and gesture notifications of ITabletExtEvents to three separately
 * assigned delegates. Each event checks only its own delegate and is skipped when that delegate is
 * null, so handlers can be attached to just the events that matter.
 */
namespace ESRI.ArcGIS.EditorExt
{
    using System.Runtime.InteropServices;

    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class ITabletExtEvents_SinkHelper : ITabletExtEvents
    {
        public ITabletExtEvents_OnGestureEventHandler m_OnGestureDelegate;
        public ITabletExtEvents_OnStartEventHandler m_OnStartDelegate;
        public ITabletExtEvents_OnStopEventHandler m_OnStopDelegate;
        /// <summary>
        /// Set to zero by the constructor and not otherwise touched by this class.
        /// </summary>
        public int m_dwCookie;

        internal ITabletExtEvents_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnGestureDelegate = null;
            this.m_OnStartDelegate = null;
            this.m_OnStopDelegate = null;
        }

        public void OnGesture(ESRITPCGestures A_1, object A_2)
        {
            if (this.m_OnGestureDelegate != null)
            {
                // The gesture value and the accompanying object are handed on unchanged.
                this.m_OnGestureDelegate(A_1, A_2);
            }
        }

        public void OnStart()
        {
            if (this.m_OnStartDelegate != null)
            {
                this.m_OnStartDelegate();
            }
        }

        public void OnStop()
        {
            if (this.m_OnStopDelegate != null)
            {
                this.m_OnStopDelegate();
            }
        }
    }
}
