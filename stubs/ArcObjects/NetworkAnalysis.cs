// Stand-in for the ArcObjects NetworkAnalysis library: only the types and members this project's code calls.
// Flags, barriers, the nearest-element finder and a connectivity trace over the stand-in's geometric network.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using Nts = NetTopologySuite.Geometries;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public enum esriWeightFilterType { esriWFNone = 0, esriWFRange = 1, esriWFBitwise = 2 }
    public enum esriFlowElements { esriFEJunctions = 0, esriFEEdges = 1, esriFEJunctionsAndEdges = 2 }
    public enum esriFlowMethod { esriFMConnected = 0, esriFMUpstream = 1, esriFMDownstream = 2 }

    [ComImport, Guid("ADAA16DE-CD6E-4921-A29E-57B47B2BC2A1")]
    public interface IFlagDisplay
    {
        int FeatureClassID { get; set; }
        int FID { get; set; }
        int SubID { get; set; }
        IGeometry Geometry { get; set; }
        ISymbol Symbol { get; set; }
    }

    [ComImport, Guid("D818AF48-1130-427D-91E2-B6E94C3DC9C0")]
    public interface IEdgeFlagDisplay : IFlagDisplay
    {
        double Percentage { get; set; }
    }

    [ComImport, Guid("0D3A42AB-80F4-4611-A72A-AB53D4056442")] public interface IJunctionFlagDisplay : IFlagDisplay { }

    [ComImport, Guid("D0001169-570C-4133-B61E-6EFD27AB14E9"), CoClass(typeof(EdgeFlagDisplayClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface EdgeFlagDisplay : IEdgeFlagDisplay { }
    [ComImport, Guid("21E81476-AF32-4777-BB26-797004145C05"), CoClass(typeof(JunctionFlagDisplayClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface JunctionFlagDisplay : IJunctionFlagDisplay { }

    /// <summary>A flag or barrier as the map shows it: the feature it is on, where, and its symbol.</summary>
    public class JunctionFlagDisplayClass : JunctionFlagDisplay
    {
        public int FeatureClassID { get; set; }
        public int FID { get; set; }
        public int SubID { get; set; }
        public IGeometry Geometry { get; set; }
        public ISymbol Symbol { get; set; }
    }

    public class EdgeFlagDisplayClass : JunctionFlagDisplayClass, EdgeFlagDisplay
    {
        public double Percentage { get; set; }
    }

    [ComImport, Guid("67342ABD-BB9E-4713-8CB1-51CD2CC0FF5D")]
    public interface INetFlag
    {
        int UserClassID { get; set; }
        int UserID { get; set; }
        int UserSubID { get; set; }
    }

    [ComImport, Guid("7214E077-58B1-4697-94B4-76C09BE154E1")]
    public interface IEdgeFlag : INetFlag
    {
        float Position { get; set; }
    }

    [ComImport, Guid("368963D4-CC27-4726-B694-3DA81CCD0FD1")] public interface IJunctionFlag : INetFlag { }

    [ComImport, Guid("9945C1C1-6904-4ACC-A59A-0C2F5CDB8EC8"), CoClass(typeof(EdgeFlagClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface EdgeFlag : IEdgeFlag { }
    [ComImport, Guid("9AEA0631-A8D7-4E03-A194-D4D575ABAD91"), CoClass(typeof(JunctionFlagClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface JunctionFlag : IJunctionFlag { }

    public class JunctionFlagClass : JunctionFlag
    {
        public int UserClassID { get; set; }
        public int UserID { get; set; }
        public int UserSubID { get; set; }
    }

    public class EdgeFlagClass : JunctionFlagClass, EdgeFlag
    {
        public float Position { get; set; }
    }

    /// <summary>Elements of one type that a trace must not enter.</summary>
    [ComImport, Guid("26656928-DD7D-40B5-94F3-61D88E4A72DF")]
    public interface INetElementBarriers
    {
        esriElementType ElementType { get; set; }
        bool IsBarrier(int EID);
    }

    [ComImport, Guid("A7869A4B-B5F2-4E35-8B41-005D9A1D2880")]
    public interface INetElementBarriersGEN
    {
        void SetBarriersByEID(ref int[] EIDs);
    }

    [ComImport, Guid("61094740-E20D-4278-B2AD-1F3AFA1116DF"), CoClass(typeof(NetElementBarriersClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface NetElementBarriers : INetElementBarriers { }

    public class NetElementBarriersClass : NetElementBarriers, INetElementBarriersGEN
    {
        readonly HashSet<int> eids = new HashSet<int>();
        public esriElementType ElementType { get; set; }
        public bool IsBarrier(int EID) { return eids.Contains(EID); }
        public void SetBarriersByEID(ref int[] EIDs) { eids.Clear(); eids.UnionWith(EIDs); }
    }

    /// <summary>Features, named by class and OID, whose elements a trace must not enter.</summary>
    [ComImport, Guid("4697A9F7-A84F-4B9E-A716-680E70F49A0A")]
    public interface ISelectionSetBarriers
    {
        void Add(int FeatureClassID, int FID);
    }

    [ComImport, Guid("E0706672-61CC-4B7A-ABD6-1BC27D2BEF3E"), CoClass(typeof(SelectionSetBarriersClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface SelectionSetBarriers : ISelectionSetBarriers { }

    public class SelectionSetBarriersClass : SelectionSetBarriers
    {
        public readonly HashSet<Tuple<int, int>> Features = new HashSet<Tuple<int, int>>();
        public void Add(int FeatureClassID, int FID) { Features.Add(Tuple.Create(FeatureClassID, FID)); }
    }

    [ComImport, Guid("432066EB-A2E6-4653-9C88-CE2100C5536F")]
    public interface IPointToEID
    {
        IMap SourceMap { get; set; }
        IGeometricNetwork GeometricNetwork { get; set; }
        double SnapTolerance { get; set; }
        void GetNearestEdge(IPoint Location, out int EdgeID, out IPoint edgeLocation, out double Percent);
        void GetNearestJunction(IPoint Location, out int JunctionID, out IPoint junctionLocation);
    }

    [ComImport, Guid("C41DBE9C-5340-4EDC-8513-0B63472CF75B"), CoClass(typeof(PointToEIDClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface PointToEID : IPointToEID { }

    /// <summary>Finds the network element nearest a point, within the snap tolerance (EID 0 if none).</summary>
    public class PointToEIDClass : PointToEID
    {
        public IMap SourceMap { get; set; }
        public IGeometricNetwork GeometricNetwork { get; set; }
        public double SnapTolerance { get; set; }

        GeometricNetworkClass Net { get { return (GeometricNetworkClass)GeometricNetwork; } }

        public void GetNearestEdge(IPoint Location, out int EdgeID, out IPoint edgeLocation, out double Percent)
        {
            var p = new Nts.Coordinate(Location.X, Location.Y);
            EdgeID = 0; edgeLocation = null; Percent = 0;
            double best = SnapTolerance;
            foreach (var e in Net.Edges)
            {
                double d = e.Line.Distance(GeometryBase.Factory.CreatePoint(p));
                if (d > best || (d == best && EdgeID != 0)) continue;
                best = d;
                EdgeID = e.EID;
                var indexed = new NetTopologySuite.LinearReferencing.LengthIndexedLine(e.Line);
                double along = indexed.Project(p);
                var at = indexed.ExtractPoint(along);
                edgeLocation = new PointClass { X = at.X, Y = at.Y };
                Percent = e.Line.Length > 0 ? along / e.Line.Length : 0;
            }
        }

        public void GetNearestJunction(IPoint Location, out int JunctionID, out IPoint junctionLocation)
        {
            JunctionID = 0; junctionLocation = null;
            double best = SnapTolerance;
            foreach (var j in Net.Junctions)
            {
                double d = j.At.Distance(new Nts.Coordinate(Location.X, Location.Y));
                if (d > best || (d == best && JunctionID != 0)) continue;
                best = d;
                JunctionID = j.EID;
                junctionLocation = new PointClass { X = j.At.X, Y = j.At.Y };
            }
        }
    }

    [ComImport, Guid("3F7E300D-13F5-4C7B-80F6-8B895D6E968D")]
    public interface INetSolver
    {
        INetwork SourceNetwork { get; set; }
        [IndexerName("ElementBarriers")] INetElementBarriers this[esriElementType ElementType] { get; set; }
        ISelectionSetBarriers SelectionSetBarriers { get; set; }
        void DisableElementClass(int UserClassID);
    }

    [ComImport, Guid("C33F526D-E40E-46A5-B60D-E6018FAD2267")]
    public interface INetSolverWeights
    {
        INetWeight JunctionFilterWeight { get; set; }
        INetWeight FromToEdgeFilterWeight { get; set; }
        INetWeight ToFromEdgeFilterWeight { get; set; }
        void SetFilterType(esriElementType ElementType, esriWeightFilterType WeightFilterType, bool applyNotOperator);
        void SetFilterRanges(esriElementType ElementType, int rangeCount, ref object fromValues, ref object toValues);
    }

    [ComImport, Guid("1AF36FBF-EB16-4A17-A088-26B0E4DFA5E7")]
    public interface INetSolverWeightsGEN
    {
        INetWeight JunctionFilterWeight { get; set; }
        INetWeight FromToEdgeFilterWeight { get; set; }
        INetWeight ToFromEdgeFilterWeight { get; set; }
        void SetFilterType(esriElementType ElementType, esriWeightFilterType WeightFilterType, bool applyNotOperator);
        void SetFilterRanges(esriElementType ElementType, ref object[] fromValues, ref object[] toValues);
    }

    [ComImport, Guid("E8490F81-621A-41F8-A41C-DD3AB48C09B7")]
    public interface ITraceFlowSolverGEN
    {
        bool TraceIndeterminateFlow { get; set; }
        void PutEdgeOrigins(ref IEdgeFlag[] edgeOrigins);
        void PutJunctionOrigins(ref IJunctionFlag[] junctionOrigins);
        void FindFlowElements(esriFlowMethod FlowMethod, esriFlowElements FlowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs);
        void FindFlowEndElements(esriFlowMethod FlowMethod, esriFlowElements FlowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs);
    }

    [ComImport, Guid("889B79E2-AE9D-4ADA-BBAA-FB3EF2AF84AC"), CoClass(typeof(TraceFlowSolverClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface TraceFlowSolver : ITraceFlowSolverGEN { }

    /// <summary>
    /// Traces the elements connected to the origins (esriFMConnected), ignoring flow direction, never
    /// entering a barrier or an element of a disabled class. The network carries no weights, so weight
    /// filters restrict nothing.
    /// </summary>
    public class TraceFlowSolverClass : TraceFlowSolver, INetSolver, INetSolverWeights, INetSolverWeightsGEN
    {
        readonly Dictionary<esriElementType, INetElementBarriers> barriers = new Dictionary<esriElementType, INetElementBarriers>();
        readonly HashSet<int> disabled = new HashSet<int>();
        IEdgeFlag[] edgeOrigins = new IEdgeFlag[0];
        IJunctionFlag[] junctionOrigins = new IJunctionFlag[0];

        public INetwork SourceNetwork { get; set; }
        public ISelectionSetBarriers SelectionSetBarriers { get; set; }
        public bool TraceIndeterminateFlow { get; set; }
        public INetWeight JunctionFilterWeight { get; set; }
        public INetWeight FromToEdgeFilterWeight { get; set; }
        public INetWeight ToFromEdgeFilterWeight { get; set; }
        /// <summary>
        /// These calls keep nothing in this stub. In ArcObjects, a filter type and its ranges
        /// confine the trace to elements whose weight values fall inside those ranges, or outside
        /// them when the NOT operator is applied.
        /// </summary>
        public void SetFilterType(esriElementType ElementType, esriWeightFilterType WeightFilterType, bool applyNotOperator) { }
        public void SetFilterRanges(esriElementType ElementType, int rangeCount, ref object fromValues, ref object toValues) { }
        public void SetFilterRanges(esriElementType ElementType, ref object[] fromValues, ref object[] toValues) { }

        [IndexerName("ElementBarriers")]
        public INetElementBarriers this[esriElementType ElementType]
        {
            get { INetElementBarriers b; return barriers.TryGetValue(ElementType, out b) ? b : null; }
            set { barriers[ElementType] = value; }
        }

        public void DisableElementClass(int UserClassID) { disabled.Add(UserClassID); }
        public void PutEdgeOrigins(ref IEdgeFlag[] edgeOrigins) { this.edgeOrigins = edgeOrigins; }
        public void PutJunctionOrigins(ref IJunctionFlag[] junctionOrigins) { this.junctionOrigins = junctionOrigins; }

        GeometricNetworkClass Net { get { return (GeometricNetworkClass)SourceNetwork; } }

        bool Blocked(GeometricNetworkClass.Element e, esriElementType type)
        {
            var b = this[type];
            var sel = SelectionSetBarriers as SelectionSetBarriersClass;
            return disabled.Contains(e.ClassID) || (b != null && b.IsBarrier(e.EID)) || (sel != null && sel.Features.Contains(Tuple.Create(e.ClassID, e.OID)));
        }

        void Trace(out HashSet<int> junctions, out HashSet<int> edges)
        {
            junctions = new HashSet<int>();
            edges = new HashSet<int>();
            var pendingJunctions = new Queue<int>();
            foreach (var flag in edgeOrigins)
                foreach (var e in Net.Edges.Where(x => x.ClassID == flag.UserClassID && x.OID == flag.UserID && x.SubID == flag.UserSubID))
                    if (!Blocked(e, esriElementType.esriETEdge) && edges.Add(e.EID)) { pendingJunctions.Enqueue(e.From); pendingJunctions.Enqueue(e.To); }
            foreach (var flag in junctionOrigins)
                foreach (var j in Net.Junctions.Where(x => x.ClassID == flag.UserClassID && x.OID == flag.UserID))
                    pendingJunctions.Enqueue(j.EID);
            while (pendingJunctions.Count > 0)
            {
                var j = Net.Junction(pendingJunctions.Dequeue());
                if (Blocked(j, esriElementType.esriETJunction) || !junctions.Add(j.EID)) continue;
                foreach (var e in Net.Edges.Where(x => x.From == j.EID || x.To == j.EID))
                    if (!Blocked(e, esriElementType.esriETEdge) && edges.Add(e.EID)) pendingJunctions.Enqueue(e.From == j.EID ? e.To : e.From);
            }
        }

        void Results(esriFlowElements which, HashSet<int> junctions, HashSet<int> edges, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs)
        {
            junctionEIDs = which == esriFlowElements.esriFEEdges ? null : EnumNetEIDArrayClass.Of(Net, esriElementType.esriETJunction, junctions);
            edgeEIDs = which == esriFlowElements.esriFEJunctions ? null : EnumNetEIDArrayClass.Of(Net, esriElementType.esriETEdge, edges);
        }

        /// <summary>
        /// FlowMethod and TraceIndeterminateFlow are ignored, so upstream and downstream traces
        /// give the same elements as a connected trace. In ArcObjects, those methods follow the
        /// flow direction stored in the network, and TraceIndeterminateFlow decides whether edges
        /// of indeterminate flow are traced.
        /// </summary>
        public void FindFlowElements(esriFlowMethod FlowMethod, esriFlowElements FlowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs)
        {
            HashSet<int> junctions, edges;
            Trace(out junctions, out edges);
            Results(FlowElements, junctions, edges, out junctionEIDs, out edgeEIDs);
        }

        /// <summary>The elements where the trace stops: junctions with at most one traced edge, and those edges.</summary>
        public void FindFlowEndElements(esriFlowMethod FlowMethod, esriFlowElements FlowElements, out IEnumNetEID junctionEIDs, out IEnumNetEID edgeEIDs)
        {
            HashSet<int> junctions, edges;
            Trace(out junctions, out edges);
            var ends = new HashSet<int>(junctions.Where(j => Net.Edges.Count(e => edges.Contains(e.EID) && (e.From == j || e.To == j)) <= 1));
            var endEdges = new HashSet<int>(edges.Where(id => ends.Contains(Net.Edge(id).From) || ends.Contains(Net.Edge(id).To)));
            Results(FlowElements, ends, endEdges, out junctionEIDs, out edgeEIDs);
        }
    }
}
