/*
 * Forwards the single topology graph build notification of ITopologyExtensionEvents2 to an
 * optional delegate, and ignores the event while no delegate is set.
 */
namespace ESRI.ArcGIS.EditorExt
{
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.None), TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class ITopologyExtensionEvents2_SinkHelper : ITopologyExtensionEvents2
    {
        public ITopologyExtensionEvents2_OnTopologyGraphBuildEventHandler m_OnTopologyGraphBuildDelegate;
        public int m_dwCookie;

        internal ITopologyExtensionEvents2_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_OnTopologyGraphBuildDelegate = null;
        }

        public void OnTopologyGraphBuild()
        {
            // Checking for null first avoids a NullReferenceException when the event fires before
            // a handler is attached.
            if (this.m_OnTopologyGraphBuildDelegate != null)
            {
                this.m_OnTopologyGraphBuildDelegate();
            }
        }
    }
}
