/*
 * Declares a parameterless void step event handler delegate hidden from COM.
 */
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.EditorExt
{
	#region *** FeatureProgress ***
	[ComVisible(false)]
	public delegate void IFeatureProgress_StepEventHandler();
	#endregion
}
