// Stand-in for the host's utility network analysis extension: it holds the current geometric network,
// the flags and barriers the tools place, the trace settings and the results, and turns results into
// the map selection. It implements the editor extension library's interfaces.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.EditorExt;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.NetworkAnalysis;

namespace ArcMapHost
{
    public class NetworkAnalysisExtension : IExtension, INetworkAnalysisExt, IUtilityNetworkAnalysisExt, INetworkAnalysisExtFlags,
        INetworkAnalysisExtBarriers, INetworkAnalysisExtWeightFilter, INetworkAnalysisExtResults, ITraceTasks
    {
        readonly MapClass map;
        readonly List<IGeometricNetwork> networks = new List<IGeometricNetwork>();
        readonly List<IFeatureLayer> layers = new List<IFeatureLayer>();
        readonly HashSet<IFeatureLayer> disabled = new HashSet<IFeatureLayer>();
        public readonly List<IEdgeFlagDisplay> EdgeFlags = new List<IEdgeFlagDisplay>();
        public readonly List<IJunctionFlagDisplay> JunctionFlags = new List<IJunctionFlagDisplay>();
        public readonly List<IEdgeFlagDisplay> EdgeBarriers = new List<IEdgeFlagDisplay>();
        public readonly List<IJunctionFlagDisplay> JunctionBarriers = new List<IJunctionFlagDisplay>();
        IEnumNetEID resultJunctions, resultEdges;

        public NetworkAnalysisExtension(MapClass map)
        {
            this.map = map;
            map.DrawExtra += Draw;
        }

        public string get_Name() { return "Utility Network Analyst"; }
        public void Startup(ref object initializationData) { }
        public void Shutdown() { }

        public void AddNetwork(IGeometricNetwork geometricNetwork) { networks.Add(geometricNetwork); }
        public void DeleteNetwork(IGeometricNetwork geometricNetwork) { networks.Remove(geometricNetwork); }
        public void AddLayer(ILayer Layer) { layers.Add((IFeatureLayer)Layer); }
        public void DropLayer(ILayer Layer) { layers.Remove((IFeatureLayer)Layer); }
        /// <summary>
        /// This is always the first network added and is read-only here, whereas the real
        /// extension's CurrentNetwork can also be set to choose among the loaded networks.
        /// </summary>
        public IGeometricNetwork CurrentNetwork { get { return networks.FirstOrDefault(); } }
        public int NetworkCount { get { return networks.Count; } }
        public int FeatureLayerCount { get { return layers.Count; } }
        public IFeatureLayer get_FeatureLayer(int index) { return layers[index]; }
        public IFeatureLayer FeatureLayer(int index) { return layers[index]; }
        /// <summary>In pixels, as the analysis toolbar's option.</summary>
        public int SnapTolerance { get { return 10; } }

        public void AddEdgeFlag(IEdgeFlagDisplay EdgeFlag) { EdgeFlags.Add(EdgeFlag); }
        public void AddJunctionFlag(IJunctionFlagDisplay JunctionFlag) { JunctionFlags.Add(JunctionFlag); }
        public IEdgeFlagDisplay get_EdgeFlag(int index) { return EdgeFlags[index]; }
        public IEdgeFlagDisplay EdgeFlag(int index) { return EdgeFlags[index]; }
        public IJunctionFlagDisplay get_JunctionFlag(int index) { return JunctionFlags[index]; }
        public IJunctionFlagDisplay JunctionFlag(int index) { return JunctionFlags[index]; }
        public int EdgeFlagCount { get { return EdgeFlags.Count; } }
        public int JunctionFlagCount { get { return JunctionFlags.Count; } }
        public void ClearFlags() { EdgeFlags.Clear(); JunctionFlags.Clear(); }

        public void AddJunctionBarrier(IJunctionFlagDisplay barrier) { JunctionBarriers.Add(barrier); }
        public void AddEdgeBarrier(IEdgeFlagDisplay barrier) { EdgeBarriers.Add(barrier); }
        public IEdgeFlagDisplay get_EdgeBarrier(int index) { return EdgeBarriers[index]; }
        public void SetDisabledLayer(IFeatureLayer disabledLayer, bool isDisabled) { if (isDisabled) disabled.Add(disabledLayer); else disabled.Remove(disabledLayer); }
        public bool GetDisabledLayer(IFeatureLayer pFeatureLayer) { return disabled.Contains(pFeatureLayer); }
        public void ClearBarriers() { EdgeBarriers.Clear(); JunctionBarriers.Clear(); }

        /// <summary>The elements under the barriers placed, by type.</summary>
        public void CreateElementBarriers(out INetElementBarriers junctionBarriers, out INetElementBarriers edgeBarriers)
        {
            junctionBarriers = Barriers(JunctionBarriers, esriElementType.esriETJunction);
            edgeBarriers = Barriers(EdgeBarriers, esriElementType.esriETEdge);
        }

        INetElementBarriers Barriers(IEnumerable<IFlagDisplay> placed, esriElementType type)
        {
            var elements = (INetElements)CurrentNetwork.Network;
            var eids = new List<int>();
            foreach (var b in placed)
            {
                var found = elements.GetEIDs(b.FeatureClassID, b.FID, type);
                for (int eid = found.Next(); eid != 0; eid = found.Next())
                {
                    int cls, oid, sub;
                    elements.QueryIDs(eid, type, out cls, out oid, out sub);
                    if (sub == b.SubID) eids.Add(eid);
                }
            }
            var barriers = new NetElementBarriersClass { ElementType = type };
            var array = eids.ToArray();
            barriers.SetBarriersByEID(ref array);
            return barriers;
        }

        /// <summary>Selected features are not used as barriers (the option is off).</summary>
        public void CreateSelectionBarriers(out ISelectionSetBarriers selectionBarriers) { selectionBarriers = new SelectionSetBarriersClass(); }

        /// <summary>
        /// This stub always reports no filter, and SetFilterType and ClearRanges below ignore their
        /// arguments; the real extension keeps the filter type and ranges a caller sets and reports
        /// them back.
        /// </summary>
        public void GetFilterType(esriElementType elementType, out esriWeightFilterType weightFilterType, out bool applyNotOperator) { weightFilterType = esriWeightFilterType.esriWFNone; applyNotOperator = false; }
        public void GetFilterRange(esriElementType elementType, int index, out object fromValue, out object toValue) { throw new ArgumentOutOfRangeException("index", "No weight filter ranges are set"); }
        public void SetFilterType(esriElementType elementType, esriWeightFilterType weightFilterType, bool applyNotOperator) { }
        public void AddFilterRange(esriElementType elementType, object fromValue, object toValue) { throw new NotSupportedException("The network holds no weights to filter on"); }
        public void ClearRanges(esriElementType elementType) { }
        public int get_FilterRangeCount(esriElementType elementType) { return 0; }
        public int FilterRangeCount(esriElementType elementType) { return 0; }
        public string JunctionWeightFilterName { get { return ""; } }
        public string FromToEdgeWeightFilterName { get { return ""; } }
        public string ToFromEdgeWeightFilterName { get { return ""; } }

        /// <summary>
        /// These are fixed values here, whereas the real extension returns the trace options chosen
        /// in its analysis options.
        /// </summary>
        public bool TraceEnds { get { return false; } }
        public esriFlowElements TraceFlowElements { get { return esriFlowElements.esriFEJunctionsAndEdges; } }
        public bool TraceIndeterminateFlow { get { return false; } }

        public bool ResultsAsSelection { get; set; }
        public void ClearResults() { resultJunctions = resultEdges = null; }
        public void SetResults(IEnumNetEID junctionEIDs, IEnumNetEID edgeEIDs) { resultJunctions = junctionEIDs; resultEdges = edgeEIDs; }

        /// <summary>Selects the features of the result elements in their layers, in place of the map's selection.</summary>
        public void CreateSelection(IEnumNetEID junctionEIDs, IEnumNetEID edgeEIDs)
        {
            SetResults(junctionEIDs, edgeEIDs);
            map.ClearSelection();
            var elements = (INetElements)CurrentNetwork.Network;
            foreach (var list in new[] { junctionEIDs, edgeEIDs })
            {
                if (list == null) continue;
                list.Reset();
                for (int eid = list.Next(); eid != 0; eid = list.Next())
                {
                    int cls, oid, sub;
                    elements.QueryIDs(eid, list.ElementType, out cls, out oid, out sub);
                    foreach (var layer in layers.Where(l => l.FeatureClass.FeatureClassID == cls))
                        ((IFeatureSelection)layer).SelectionSet.Add(oid);
                }
            }
            map.Refresh();
        }

        /// <summary>Flags as squares in their symbol's colour (green by default), barriers as red crosses.</summary>
        void Draw(Graphics g, DisplayTransformationClass t)
        {
            foreach (var flag in EdgeFlags.Cast<IFlagDisplay>().Concat(JunctionFlags))
            {
                if (flag.Geometry is IPoint p)
                {
                    var at = t.ToPixel(p.X, p.Y);
                    var color = flag.Symbol is IMarkerSymbol m ? RgbColorClass.ToColor(m.Color, Color.Green) : Color.Green;
                    using (var brush = new SolidBrush(color)) g.FillRectangle(brush, at.X - 4, at.Y - 4, 8, 8);
                }
            }
            foreach (var barrier in EdgeBarriers.Cast<IFlagDisplay>().Concat(JunctionBarriers))
            {
                if (barrier.Geometry is IPoint p)
                {
                    var at = t.ToPixel(p.X, p.Y);
                    using (var pen = new Pen(Color.Red, 2)) { g.DrawLine(pen, at.X - 5, at.Y - 5, at.X + 5, at.Y + 5); g.DrawLine(pen, at.X - 5, at.Y + 5, at.X + 5, at.Y - 5); }
                }
            }
        }
    }
}
