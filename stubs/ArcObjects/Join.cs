// Stand-in for the ArcObjects Geodatabase library: in-memory relationship classes and the joins a layer
// displays through them.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    /// <summary>Relates the rows of two classes whose key fields hold the same value.</summary>
    public class RelationshipClass : IRelationshipClass
    {
        public readonly RowSource Origin, Destination;
        public readonly string OriginKey, DestinationKey;

        public RelationshipClass(RowSource origin, string originKey, RowSource destination, string destinationKey)
        {
            Origin = origin; OriginKey = originKey; Destination = destination; DestinationKey = destinationKey;
        }

        public IObjectClass OriginClass { get { return Origin as IObjectClass; } }
        public IObjectClass DestinationClass { get { return Destination as IObjectClass; } }

        public ISet GetObjectsRelatedToObject(IObject anObject)
        {
            var row = (RowClass)anObject;
            bool forward = row.Source != Destination;
            var from = forward ? Origin : Destination;
            var to = forward ? Destination : Origin;
            object key = row.Values[from.FindField(forward ? OriginKey : DestinationKey)];
            var set = new SetClass();
            foreach (int oid in Join.Matches(to, forward ? DestinationKey : OriginKey, key)) set.Add(to.Row(oid));
            return set;
        }
    }

    public class MemoryRelationshipClassFactoryClass : MemoryRelationshipClassFactory
    {
        public IRelationshipClass Open(string Name, IObjectClass OriginClass, string OriginPrimaryKey, IObjectClass DestinationClass, string OriginForeignKey, string forwardPathLabel, string backwardPathLabel, esriRelCardinality Cardinality)
        {
            // Name, both path labels and Cardinality are ignored here and the relationship only
            // pairs the two key fields, unlike ArcObjects, whose memory relationship class keeps
            // the name and cardinality it is given.
            return new RelationshipClass((RowSource)OriginClass, OriginPrimaryKey, (RowSource)DestinationClass, OriginForeignKey);
        }
    }

    public class RelQueryTableFactoryClass : RelQueryTableFactory
    {
        public ITable Open(IRelationshipClass RelationshipClass, bool joinForward, IQueryFilter srcQueryFilter, ISelectionSet srcSelectionSet, string TargetColumns, bool DoNotPushJoinToDB, bool LeftOuterJoin)
        {
            var rel = (RelationshipClass)RelationshipClass;
            // The query filter, selection set, TargetColumns, DoNotPushJoinToDB and LeftOuterJoin
            // are ignored, so the result always keeps every primary row and every field of both
            // sources. In ArcObjects, LeftOuterJoin false gives an inner join that drops primary
            // rows without a match, and the filter, selection set and column list narrow the
            // table.
            return joinForward ? new Join(rel.Origin, rel.OriginKey, rel.Destination, rel.DestinationKey) : new Join(rel.Destination, rel.DestinationKey, rel.Origin, rel.OriginKey);
        }
    }

    /// <summary>
    /// A left outer join: every row of the primary source, followed by the fields of the first
    /// joined row with the same key value (nulls where there is none). Fields are named
    /// table.FIELD; a source that is itself a join keeps its names.
    /// </summary>
    public class Join : RowSource, ITable, IFeatureClass, IDataset
    {
        public readonly RowSource Primary, Joined;
        readonly int primaryKey, joinedKey;
        readonly FieldsClass fields = new FieldsClass();

        public Join(RowSource primary, string primaryKey, RowSource joined, string joinedKey)
        {
            Primary = primary; Joined = joined;
            this.primaryKey = primary.FindField(primaryKey);
            this.joinedKey = joined.FindField(joinedKey);
            foreach (var source in new[] { primary, joined })
                foreach (var f in source.FieldList.List) fields.List.Add(source is Join ? f : f.Copy(source.Name + "." + f.Name));
        }

        public static bool SameKey(object a, object b)
        {
            if (a == null || b == null || a is DBNull || b is DBNull) return false;
            double x, y;
            var inv = CultureInfo.InvariantCulture;
            if (double.TryParse(Convert.ToString(a, inv), NumberStyles.Float, inv, out x) && double.TryParse(Convert.ToString(b, inv), NumberStyles.Float, inv, out y)) return x == y;
            return Equals(a, b);
        }

        internal static IEnumerable<int> Matches(RowSource source, string keyField, object key)
        {
            int k = source.FindField(keyField);
            return source.OIDs.Where(oid => SameKey(source.Values(oid)[k], key));
        }

        public override string Name { get { return Primary.Name; } }
        public override FieldsClass FieldList { get { return fields; } }
        public override IEnumerable<int> OIDs { get { return Primary.OIDs; } }
        public override esriFeatureType FeatureType { get { return Primary.FeatureType; } }

        public override object[] Values(int oid)
        {
            var left = Primary.Values(oid);
            if (left == null) return null;
            int match = Matches(Joined, Joined.FieldList.List[joinedKey].Name, left[primaryKey]).DefaultIfEmpty(-1).First();
            var right = match < 0 ? Enumerable.Repeat((object)DBNull.Value, Joined.FieldList.List.Count).ToArray() : Joined.Values(match);
            return left.Concat(right).ToArray();
        }

        RowSource Base { get { return Primary is Join j ? j.Base : Primary; } }
        public int ObjectClassID { get { return ((IObjectClass)Base).ObjectClassID; } }
        public int FeatureClassID { get { return ObjectClassID; } }
        public string AliasName { get { return Name; } }
        public esriGeometryType ShapeType { get { return ((IFeatureClass)Base).ShapeType; } }
        public string ShapeFieldName { get { int i = ShapeIndex; return i < 0 ? null : fields.List[i].Name; } }
        public IFeatureDataset FeatureDataset { get { return ((IFeatureClass)Base).FeatureDataset; } }
        public IWorkspace Workspace { get { return ((IDataset)Base).Workspace; } }
        public void Delete() { throw new COMException("A join can't be deleted"); }

        IFeatureCursor IFeatureClass.Search(IQueryFilter filter, bool Recycling) { return Search(filter); }
        IFeatureCursor IFeatureClass.Update(IQueryFilter filter, bool Recycling) { return Search(filter); }
        IFeatureCursor IFeatureClass.Insert(bool useBuffering) { throw new COMException("Rows can't be added to a join"); }
        public IFeatureBuffer CreateFeatureBuffer() { throw new COMException("Rows can't be added to a join"); }
        public IFeature CreateFeature() { throw new COMException("Rows can't be added to a join"); }
    }
}
