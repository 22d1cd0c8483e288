// Stand-in for the ArcObjects Geodatabase library: a geometric network built from edge and junction
// feature classes, connected where end points meet, and the element ID lists the tracing code passes on.
using System;
using System.Collections.Generic;
using System.Linq;
using ESRI.ArcGIS.Geometry;
using Nts = NetTopologySuite.Geometries;

namespace ESRI.ArcGIS.Geodatabase
{
    public class GeometricNetworkClass : IGeometricNetwork, INetwork, INetElements, INetSchema, IUtilityNetwork
    {
        public class Element { public int EID, ClassID, OID, SubID; }
        public class JunctionElement : Element { public Nts.Coordinate At; }
        public class EdgeElement : Element { public int From, To; public Nts.LineString Line; }

        public readonly string Name;
        public readonly List<JunctionElement> Junctions = new List<JunctionElement>();
        public readonly List<EdgeElement> Edges = new List<EdgeElement>();
        public readonly List<TableClass> Classes = new List<TableClass>();

        /// <summary>
        /// Every junction feature becomes a junction; every edge feature an edge between the
        /// junctions at its two ends, with a junction of no class (an orphan) where none stands.
        /// </summary>
        public GeometricNetworkClass(string name, IEnumerable<TableClass> edgeClasses, IEnumerable<TableClass> junctionClasses)
        {
            Name = name;
            foreach (var table in junctionClasses)
            {
                table.NetworkFeatureType = esriFeatureType.esriFTSimpleJunction;
                Classes.Add(table);
                foreach (int oid in table.OIDs)
                    if (table.Values(oid)[table.ShapeIndex] is Nts.Point p)
                        Junctions.Add(new JunctionElement { EID = Junctions.Count + 1, ClassID = table.ObjectClassID, OID = oid, At = p.Coordinate });
            }
            foreach (var table in edgeClasses)
            {
                table.NetworkFeatureType = esriFeatureType.esriFTComplexEdge;
                Classes.Add(table);
                foreach (int oid in table.OIDs)
                {
                    if (!(table.Values(oid)[table.ShapeIndex] is Nts.Geometry g)) continue;
                    var line = g as Nts.LineString;
                    if (line == null) { var merger = new NetTopologySuite.Operation.Linemerge.LineMerger(); merger.Add(g); line = (Nts.LineString)merger.GetMergedLineStrings().First(); }
                    // Each edge feature becomes one edge element with SubID 0, joined only at its
                    // two end points. In ArcGIS, a complex edge is split into one element per span
                    // at every junction lying along it.
                    Edges.Add(new EdgeElement { EID = Edges.Count + 1, ClassID = table.ObjectClassID, OID = oid, Line = line, From = JunctionAt(line.StartPoint.Coordinate), To = JunctionAt(line.EndPoint.Coordinate) });
                }
            }
        }

        int JunctionAt(Nts.Coordinate c)
        {
            var j = Junctions.FirstOrDefault(x => x.At.Distance(c) < 1e-6);
            if (j != null) return j.EID;
            int eid = Junctions.Count + 1;
            // An orphan junction here gets ClassID 0 and an OID equal to its EID. In ArcGIS,
            // orphan junctions are rows of the network's own orphan junction feature class, which
            // has a real class ID.
            Junctions.Add(new JunctionElement { EID = eid, ClassID = 0, OID = eid, At = c });
            return eid;
        }

        public JunctionElement Junction(int eid) { return Junctions[eid - 1]; }
        public EdgeElement Edge(int eid) { return Edges[eid - 1]; }
        Element Find(int eid, esriElementType type) { return type == esriElementType.esriETEdge ? (Element)Edges.FirstOrDefault(e => e.EID == eid) : Junctions.FirstOrDefault(j => j.EID == eid); }

        public INetwork Network { get { return this; } }

        public bool IsValidElement(int EID, esriElementType ElementType) { return Find(EID, ElementType) != null; }

        public void QueryIDs(int EID, esriElementType ElementType, out int UserClassID, out int UserID, out int UserSubID)
        {
            var e = Find(EID, ElementType);
            if (e == null) throw new System.Runtime.InteropServices.COMException("No element " + EID);
            UserClassID = e.ClassID; UserID = e.OID; UserSubID = e.SubID;
        }

        public IEnumNetEID GetEIDs(int UserClassID, int UserID, esriElementType ElementType)
        {
            IEnumerable<Element> all = ElementType == esriElementType.esriETEdge ? (IEnumerable<Element>)Edges : Junctions;
            return EnumNetEIDArrayClass.Of(this, ElementType, all.Where(e => e.ClassID == UserClassID && e.OID == UserID).Select(e => e.EID));
        }

        /// <summary>The network holds no weights.</summary>
        [System.Runtime.CompilerServices.IndexerName("WeightByName")]
        public INetWeight this[string WeightName] { get { return null; } }
    }

    /// <summary>A list of element IDs of one type, walked with Next (0 after the last).</summary>
    public class EnumNetEIDArrayClass : EnumNetEIDArray, IEnumNetEIDBuilder
    {
        readonly List<int> eids = new List<int>();
        int position;
        public INetwork Network { get; set; }
        public esriElementType ElementType { get; set; }
        public int Count { get { return eids.Count; } }
        public void Add(int EID) { eids.Add(EID); }
        public int Next() { return position < eids.Count ? eids[position++] : 0; }
        public void Reset() { position = 0; }

        public static EnumNetEIDArrayClass Of(INetwork network, esriElementType type, IEnumerable<int> eids)
        {
            var list = new EnumNetEIDArrayClass { Network = network, ElementType = type };
            list.eids.AddRange(eids.OrderBy(e => e));
            return list;
        }
    }
}
