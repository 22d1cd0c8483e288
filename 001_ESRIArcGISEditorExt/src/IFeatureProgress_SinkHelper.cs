/*
 * Implements IFeatureProgress so that each Step call is forwarded to an optional delegate. Every
 * property setter discards its value, and IsCancelled always reports false.
 */
namespace ESRI.ArcGIS.EditorExt
{
    using ESRI.ArcGIS.Geodatabase;
    using System.Runtime.InteropServices;

    [TypeLibType(TypeLibTypeFlags.FHidden), ClassInterface(ClassInterfaceType.None)]
    public sealed class IFeatureProgress_SinkHelper : IFeatureProgress
    {
        public IFeatureProgress_StepEventHandler m_StepDelegate;
        public int m_dwCookie;

        internal IFeatureProgress_SinkHelper()
        {
            this.m_dwCookie = 0;
            this.m_StepDelegate = null;
        }

        /// <summary>
        /// The name, feature bounds, position and step size are accepted and dropped, because this
        /// helper keeps no state for any of them.
        /// </summary>
        public string FeatureClassName
        {
            set
            {
            }
        }

        public bool IsCancelled
        {
            get
            {
                // A caller that polls this property never sees a cancellation request from this
                // helper.
                return false;
            }
        }

        public int MaxFeatures
        {
            set
            {
            }
        }

        public int MinFeatures
        {
            set
            {
            }
        }

        public int Position
        {
            set
            {
            }
        }

        public int StepValue
        {
            set
            {
            }
        }

        public void Step()
        {
            if (this.m_StepDelegate != null)
            {
                this.m_StepDelegate();
            }
        }
    }
}
