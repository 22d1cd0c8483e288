// Stand-in for the ArcObjects Geodatabase library: tables, feature classes, rows, cursors and
// workspaces kept as plain text files (one TAB-separated .tab file per dataset, geometry as WKT).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using NetTopologySuite.IO;
using Nts = NetTopologySuite.Geometries;

namespace ESRI.ArcGIS.Geodatabase
{
    public class FieldClass : Field, IFieldEdit
    {
        public string Name { get; set; }
        string alias;
        /// <summary>The field's name unless an alias is given (kept in the header as NAME:Type=Alias).</summary>
        public string AliasName { get { return alias ?? Name; } set { alias = value; } }
        public esriFieldType Type { get; set; }
        public esriGeometryType GeometryType { get; set; }
        public bool Editable { get { return Type != esriFieldType.esriFieldTypeOID && !Derived; } }
        /// <summary>Shape_Area and Shape_Length, which the store keeps from the geometry.</summary>
        public bool Derived { get { return Name == "Shape_Area" || Name == "Shape_Length"; } }

        public FieldClass() { }
        public FieldClass(string name, esriFieldType type) { Name = name; Type = type; }
        public FieldClass Copy(string name) { return new FieldClass(name, Type) { alias = alias, GeometryType = GeometryType }; }
    }

    public class FieldsClass : Fields, IFieldsEdit, IClone
    {
        internal readonly List<FieldClass> List = new List<FieldClass>();
        public int FieldCount { get { return List.Count; } }
        [IndexerName("Field")] public IField this[int index] { get { return List[index]; } }
        public void AddField(IField Field) { List.Add((FieldClass)Field); }

        /// <summary>Field names match without regard to case, as in the geodatabase.</summary>
        public int FindField(string Name)
        {
            return List.FindIndex(f => string.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase));
        }

        public IClone Clone()
        {
            var copy = new FieldsClass();
            foreach (var f in List) copy.List.Add(f.Copy(f.Name));
            return copy;
        }
        public void Assign(IClone src) { List.Clear(); List.AddRange(((FieldsClass)src).List); }
        public bool IsEqual(IClone other) { return other is FieldsClass o && o.List.Select(f => f.Name).SequenceEqual(List.Select(f => f.Name)); }
        public bool IsIdentical(IClone other) { return ReferenceEquals(this, other); }
    }

    public class IndexClass : Index, IIndexEdit
    {
        public string Name { get; set; }
        public IFields Fields { get; set; }
        public bool IsAscending { get; set; }
    }

    public class IndexesClass : IIndexes, IClone
    {
        internal readonly List<IIndex> List = new List<IIndex>();
        public int IndexCount { get { return List.Count; } }
        [IndexerName("Index")] public IIndex this[int index] { get { return List[index]; } }
        public IClone Clone() { var c = new IndexesClass(); c.List.AddRange(List); return c; }
        public void Assign(IClone src) { List.Clear(); List.AddRange(((IndexesClass)src).List); }
        public bool IsEqual(IClone other) { return other is IndexesClass o && o.List.SequenceEqual(List); }
        public bool IsIdentical(IClone other) { return ReferenceEquals(this, other); }
    }

    public class QueryFilterClass : QueryFilter
    {
        public string WhereClause { get; set; }
        /// <summary>
        /// The field name is ignored in this stub, so every search returns all fields; in
        /// ArcObjects AddField appends the name to the filter's SubFields list. SpatialFilterClass
        /// below does the same.
        /// </summary>
        public void AddField(string fieldName) { }
    }

    public class SpatialFilterClass : SpatialFilter
    {
        public string WhereClause { get; set; }
        public void AddField(string fieldName) { }
        public IGeometry Geometry { get; set; }
        public string GeometryField { get; set; }
        public esriSpatialRelEnum SpatialRel { get; set; }
        /// <summary>
        /// The output spatial reference is dropped and always reads back as null here, so shapes
        /// come back as stored. In ArcObjects, setting it makes the cursor return geometry
        /// projected into that reference.
        /// </summary>
        [IndexerName("OutputSpatialReference")] public ISpatialReference this[string fieldName] { get { return null; } set { } }
    }

    /// <summary>
    /// What the cursors, selections and joins read rows from: a stored table or a join of tables.
    /// Every row is an array of values in field order; geometry is held as a NetTopologySuite shape.
    /// </summary>
    public abstract class RowSource : IClass
    {
        public abstract string Name { get; }
        public abstract FieldsClass FieldList { get; }
        public IFields Fields { get { return FieldList; } }
        public int FindField(string Name) { return FieldList.FindField(Name); }
        public virtual IIndexes Indexes { get { return new IndexesClass(); } }
        public virtual void AddIndex(IIndex Index) { }
        public int ShapeIndex { get { return FieldList.List.FindIndex(f => f.Type == esriFieldType.esriFieldTypeGeometry); } }
        public abstract IEnumerable<int> OIDs { get; }
        public abstract object[] Values(int oid);
        public virtual esriFeatureType FeatureType { get { return esriFeatureType.esriFTSimple; } }

        public virtual void Store(RowClass row) { throw new COMException("The rows of " + Name + " can't be edited"); }
        public virtual void Delete(int oid) { throw new COMException("The rows of " + Name + " can't be edited"); }
        public virtual int Insert(object[] values) { throw new COMException("Rows can't be added to " + Name); }

        /// <summary>The OIDs whose rows pass the filter's where clause and spatial relation.</summary>
        public List<int> Matching(IQueryFilter filter, IEnumerable<int> among = null)
        {
            var where = filter == null || string.IsNullOrWhiteSpace(filter.WhereClause) ? null : Where.Parse(filter.WhereClause);
            var spatial = filter as ISpatialFilter;
            var shape = spatial != null && spatial.Geometry != null ? GeometryBase.ToNts(spatial.Geometry) : null;
            int shapeIndex = ShapeIndex;
            var result = new List<int>();
            foreach (int oid in among ?? OIDs)
            {
                var values = Values(oid);
                if (values == null) continue;
                if (where != null && !where(name => { int i = FindField(name); if (i < 0) throw new COMException("No field " + name + " in " + Name); return values[i]; })) continue;
                if (shape != null && !Relates(shape, values[shapeIndex] as Nts.Geometry, spatial.SpatialRel)) continue;
                result.Add(oid);
            }
            return result;
        }

        static bool Relates(Nts.Geometry filter, Nts.Geometry shape, esriSpatialRelEnum rel)
        {
            if (shape == null || shape.IsEmpty) return false;
            switch (rel)
            {
                case esriSpatialRelEnum.esriSpatialRelContains: return filter.Contains(shape);
                case esriSpatialRelEnum.esriSpatialRelWithin: return shape.Within(filter);
                case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects: return filter.EnvelopeInternal.Intersects(shape.EnvelopeInternal);
                // Touches, Overlaps, Crosses and any other relation fall back to a plain
                // intersection test in this stub, while ArcObjects evaluates each relation as
                // named.
                default: return filter.Intersects(shape);
            }
        }

        public RowClass Row(int oid)
        {
            var values = Values(oid);
            return values == null ? null : new RowClass(this, oid, (object[])values.Clone());
        }

        public CursorClass Search(IQueryFilter filter) { return new CursorClass(this, Matching(filter)); }

        /// <summary>
        /// Recycling is ignored: every row this stub returns is a separate object. A recycling
        /// ArcObjects cursor reuses one row object for each call to NextRow.
        /// </summary>
        public ICursor Search(IQueryFilter QueryFilter, bool Recycling) { return Search(QueryFilter); }
        /// <summary>
        /// An update cursor here is the same search cursor; its UpdateRow and DeleteRow write
        /// straight to the file through the table.
        /// </summary>
        public ICursor Update(IQueryFilter QueryFilter, bool Recycling) { return Search(QueryFilter); }
        public int RowCount(IQueryFilter QueryFilter) { return Matching(QueryFilter).Count; }
        public int FeatureCount(IQueryFilter QueryFilter) { return Matching(QueryFilter).Count; }

        /// <summary>
        /// The selection type and the selection container are ignored here; the set always holds
        /// plain OIDs in memory.
        /// </summary>
        public ISelectionSet Select(IQueryFilter QueryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer)
        {
            var set = new SelectionSetClass(this);
            if (selOption != esriSelectionOption.esriSelectionOptionEmpty) foreach (int oid in Matching(QueryFilter)) set.Add(oid);
            return set;
        }

        /// <summary>Only stored tables take new rows.</summary>
        public virtual ICursor Insert(bool useBuffering) { throw new COMException("Rows can't be added to " + Name); }
        public virtual IRowBuffer CreateRowBuffer() { throw new COMException("Rows can't be added to " + Name); }
        public virtual IRow CreateRow() { throw new COMException("Rows can't be added to " + Name); }
        public virtual void DeleteSearchedRows(IQueryFilter QueryFilter) { throw new COMException("Rows can't be deleted from " + Name); }
    }

    /// <summary>A table or feature class stored as one text file in its workspace folder.</summary>
    public class TableClass : RowSource, ITable, IFeatureClass, IDataset, IGeoDataset, IFeatureDataset
    {
        static int lastClassID;
        readonly string name;
        readonly FieldsClass fields = new FieldsClass();
        readonly SortedDictionary<int, object[]> rows = new SortedDictionary<int, object[]>();
        readonly IndexesClass indexes = new IndexesClass();
        int nextOID = 1;

        public WorkspaceClass Owner { get; private set; }
        public string FilePath { get; private set; }
        public int ObjectClassID { get; private set; }
        public int FeatureClassID { get { return ObjectClassID; } }
        /// <summary>Set by the geometric network for the classes it is built from.</summary>
        public esriFeatureType NetworkFeatureType = esriFeatureType.esriFTSimple;

        TableClass(WorkspaceClass owner, string name)
        {
            Owner = owner;
            this.name = name;
            FilePath = Path.Combine(owner.PathName, name + WorkspaceClass.Extension);
            // The class ID is counted up for each table object created in this process, so it can
            // differ between runs. In a geodatabase the ID is stored with the class and stays the
            // same.
            ObjectClassID = ++lastClassID;
        }

        public override string Name { get { return name; } }
        public string AliasName { get { return name; } }
        public override FieldsClass FieldList { get { return fields; } }
        public override IIndexes Indexes { get { return indexes; } }
        /// <summary>
        /// The index is only listed. It is not saved to the file or used by searches, which scan
        /// every row; ArcObjects builds and stores the index in the dataset.
        /// </summary>
        public override void AddIndex(IIndex Index) { indexes.List.Add(Index); }
        public override IEnumerable<int> OIDs { get { return rows.Keys.ToList(); } }
        public override object[] Values(int oid) { object[] v; return rows.TryGetValue(oid, out v) ? v : null; }
        public override esriFeatureType FeatureType { get { return NetworkFeatureType; } }
        public esriGeometryType ShapeType { get { int i = ShapeIndex; return i < 0 ? esriGeometryType.esriGeometryNull : fields.List[i].GeometryType; } }
        public string ShapeFieldName { get { int i = ShapeIndex; return i < 0 ? null : fields.List[i].Name; } }
        /// <summary>
        /// Every class here answers as its own feature dataset, while in ArcObjects a class that
        /// sits outside a feature dataset gives null.
        /// </summary>
        public IFeatureDataset FeatureDataset { get { return this; } }
        public IWorkspace Workspace { get { return Owner; } }
        /// <summary>
        /// No spatial reference is kept, so this stub always gives null, where an ArcObjects
        /// feature class returns the one it was created with.
        /// </summary>
        public ISpatialReference SpatialReference { get { return null; } }
        int OIDIndex { get { return fields.List.FindIndex(f => f.Type == esriFieldType.esriFieldTypeOID); } }

        public IEnvelope Extent
        {
            get
            {
                var env = new Nts.Envelope();
                int s = ShapeIndex;
                foreach (var v in rows.Values) if (v[s] is Nts.Geometry g) env.ExpandToInclude(g.EnvelopeInternal);
                return new EnvelopeClass { XMin = env.MinX, YMin = env.MinY, XMax = env.MaxX, YMax = env.MaxY };
            }
        }

        static readonly Dictionary<string, TableClass> open = new Dictionary<string, TableClass>();

        /// <summary>One object per file, so every opener sees the same rows.</summary>
        internal static TableClass Open(WorkspaceClass owner, string name)
        {
            string path = Path.GetFullPath(Path.Combine(owner.PathName, name + WorkspaceClass.Extension));
            TableClass table;
            if (open.TryGetValue(path, out table)) return table;
            if (!File.Exists(path)) throw new COMException("Dataset " + name + " not found in " + owner.PathName);
            table = new TableClass(owner, name);
            table.Load();
            open[path] = table;
            return table;
        }

        internal static TableClass Create(WorkspaceClass owner, string name, FieldsClass schema)
        {
            if (string.IsNullOrWhiteSpace(name)) throw new COMException("A table needs a name");
            var table = new TableClass(owner, name);
            foreach (var f in schema.List) table.fields.List.Add(f.Copy(f.Name));
            if (table.OIDIndex < 0) table.fields.List.Insert(0, new FieldClass(owner.Kind == WorkspaceKind.Shapefile ? "FID" : "OBJECTID", esriFieldType.esriFieldTypeOID));
            table.Save();
            open[Path.GetFullPath(table.FilePath)] = table;
            return table;
        }

        static readonly string[] typeNames = { "SmallInteger", "Integer", "Single", "Double", "String", "Date", "OID" };

        void Load()
        {
            var lines = File.ReadAllLines(FilePath);
            foreach (string column in lines[0].Split('\t'))
            {
                var parts = column.Split(new[] { '=' }, 2);
                int colon = parts[0].IndexOf(':');
                string fname = parts[0].Substring(0, colon), type = parts[0].Substring(colon + 1);
                int t = Array.IndexOf(typeNames, type);
                var field = t >= 0 ? new FieldClass(fname, (esriFieldType)t)
                    : new FieldClass(fname, esriFieldType.esriFieldTypeGeometry) { GeometryType = (esriGeometryType)Enum.Parse(typeof(esriGeometryType), "esriGeometry" + type) };
                if (parts.Length > 1) field.AliasName = parts[1];
                fields.List.Add(field);
            }
            var reader = new WKTReader();
            int oidIndex = OIDIndex;
            for (int n = 1; n < lines.Length; n++)
            {
                if (lines[n].Length == 0) continue;
                var cells = lines[n].Split('\t');
                var values = new object[fields.List.Count];
                for (int i = 0; i < values.Length; i++)
                {
                    string cell = i < cells.Length ? cells[i] : "";
                    values[i] = cell.Length == 0 ? DBNull.Value
                        : fields.List[i].Type == esriFieldType.esriFieldTypeGeometry ? (object)reader.Read(cell)
                        : Coerce(cell, fields.List[i].Type);
                }
                int oid = Convert.ToInt32(values[oidIndex]);
                rows[oid] = values;
                nextOID = Math.Max(nextOID, oid + 1);
            }
        }

        void Save()
        {
            var text = new StringBuilder();
            text.Append(string.Join("\t", fields.List.Select(f => f.Name + ":" + (f.Type == esriFieldType.esriFieldTypeGeometry ? f.GeometryType.ToString().Substring(12) : typeNames[(int)f.Type]) + (f.AliasName != f.Name ? "=" + f.AliasName : "")))).Append('\n');
            var writer = new WKTWriter();
            foreach (var values in rows.Values)
            {
                text.Append(string.Join("\t", values.Select(v =>
                    v is Nts.Geometry g ? writer.Write(g)
                    : v is IFormattable f ? f.ToString(v is DateTime ? "s" : null, CultureInfo.InvariantCulture)
                    : Convert.ToString(v, CultureInfo.InvariantCulture).Replace('\t', ' ').Replace('\n', ' ')))).Append('\n');
            }
            File.WriteAllText(FilePath, text.ToString());
        }

        /// <summary>Turns a value into the field's type, as the geodatabase does on assignment.</summary>
        public static object Coerce(object value, esriFieldType type)
        {
            if (value == null || value is DBNull) return DBNull.Value;
            var inv = CultureInfo.InvariantCulture;
            switch (type)
            {
                case esriFieldType.esriFieldTypeSmallInteger: return Convert.ToInt16(Convert.ToDouble(value, inv));
                case esriFieldType.esriFieldTypeInteger:
                case esriFieldType.esriFieldTypeOID: return Convert.ToInt32(Convert.ToDouble(value, inv));
                case esriFieldType.esriFieldTypeSingle: return Convert.ToSingle(value, inv);
                case esriFieldType.esriFieldTypeDouble: return Convert.ToDouble(value, inv);
                case esriFieldType.esriFieldTypeDate: return Convert.ToDateTime(value, inv);
                case esriFieldType.esriFieldTypeString: return Convert.ToString(value, inv);
                default: return value;
            }
        }

        /// <summary>A new row's values: nulls in a geodatabase, zeros and blanks in a shapefile.</summary>
        object[] NewValues()
        {
            var values = new object[fields.List.Count];
            for (int i = 0; i < values.Length; i++)
            {
                var t = fields.List[i].Type;
                values[i] = Owner.Kind != WorkspaceKind.Shapefile || t == esriFieldType.esriFieldTypeGeometry ? DBNull.Value
                    : t == esriFieldType.esriFieldTypeString ? (object)"" : Coerce(0, t);
            }
            return values;
        }

        void Derive(object[] values)
        {
            var shape = values[ShapeIndex < 0 ? 0 : ShapeIndex] as Nts.Geometry;
            for (int i = 0; i < fields.List.Count; i++)
            {
                if (!fields.List[i].Derived) continue;
                values[i] = shape == null ? DBNull.Value : (object)(fields.List[i].Name == "Shape_Area" ? shape.Area : shape.Length);
            }
        }

        public override int Insert(object[] values)
        {
            int oid = nextOID++;
            var stored = NewValues();
            if (values != null) for (int i = 0; i < stored.Length; i++) if (values[i] != null && !(values[i] is DBNull) && fields.List[i].Editable) stored[i] = values[i];
            stored[OIDIndex] = oid;
            Derive(stored);
            rows[oid] = stored;
            Save();
            return oid;
        }

        public override void Store(RowClass row)
        {
            if (!rows.ContainsKey(row.OID)) throw new COMException("Row " + row.OID + " of " + Name + " no longer exists");
            var stored = (object[])row.Values.Clone();
            Derive(stored);
            rows[row.OID] = stored;
            Save();
        }

        public override void Delete(int oid) { rows.Remove(oid); Save(); }

        /// <summary>Removes the file and forgets the table.</summary>
        public void Delete()
        {
            open.Remove(Path.GetFullPath(FilePath));
            File.Delete(FilePath);
            rows.Clear();
        }

        IFeatureCursor IFeatureClass.Search(IQueryFilter filter, bool Recycling) { return Search(filter); }
        IFeatureCursor IFeatureClass.Update(IQueryFilter filter, bool Recycling) { return Search(filter); }
        public override ICursor Insert(bool useBuffering) { return new CursorClass(this, new List<int>()); }
        IFeatureCursor IFeatureClass.Insert(bool useBuffering) { return new CursorClass(this, new List<int>()); }
        public override IRowBuffer CreateRowBuffer() { return new RowClass(this, -1, NewValues()); }
        public IFeatureBuffer CreateFeatureBuffer() { return new RowClass(this, -1, NewValues()); }
        public override IRow CreateRow() { return Row(Insert(null)); }
        public IFeature CreateFeature() { return Row(Insert(null)); }
        public override void DeleteSearchedRows(IQueryFilter QueryFilter) { foreach (int oid in Matching(QueryFilter)) rows.Remove(oid); Save(); }
    }

    /// <summary>A row of a table, or a buffer for a row not yet inserted (OID -1).</summary>
    public class RowClass : IFeature, IFeatureBuffer
    {
        readonly RowSource source;
        internal object[] Values;

        public RowClass(RowSource source, int oid, object[] values) { this.source = source; OID = oid; Values = values; }

        public RowSource Source { get { return source; } }

        public int OID { get; private set; }
        public IFields Fields { get { return source.Fields; } }
        public ITable Table { get { return source as ITable; } }
        public IObjectClass Class { get { return source as IObjectClass; } }
        public esriFeatureType FeatureType { get { return source.FeatureType; } }

        [IndexerName("Value")]
        public object this[int index]
        {
            get { return Values[index] is Nts.Geometry g ? GeometryBase.FromNts(g.Copy()) : Values[index]; }
            set
            {
                var field = source.FieldList.List[index];
                Values[index] = field.Type == esriFieldType.esriFieldTypeGeometry ? (object)GeometryBase.ToNts((IGeometry)value).Copy() : TableClass.Coerce(value, field.Type);
            }
        }

        public IGeometry Shape
        {
            get { int i = source.ShapeIndex; return Values[i] is Nts.Geometry ? (IGeometry)this[i] : null; }
            set { this[source.ShapeIndex] = value; }
        }
        /// <summary>
        /// Shape already hands out a copy here, so ShapeCopy gives the same result. In ArcObjects,
        /// Shape returns the feature's own geometry and ShapeCopy returns a clone.
        /// </summary>
        public IGeometry ShapeCopy { get { return Shape; } }
        public IEnvelope Extent { get { return Shape.Envelope; } }

        public void Store() { source.Store(this); }
        public void Delete() { source.Delete(OID); }
    }

    /// <summary>Walks the rows found when it was opened; also inserts rows into its table.</summary>
    public class CursorClass : ICursor, IFeatureCursor
    {
        readonly RowSource source;
        readonly List<int> oids;
        int position = -1;

        public CursorClass(RowSource source, List<int> oids) { this.source = source; this.oids = oids; }

        public IFields Fields { get { return source.Fields; } }
        public int FindField(string Name) { return source.FindField(Name); }

        public RowClass Next()
        {
            while (++position < oids.Count)
            {
                var row = source.Row(oids[position]);
                if (row != null) return row;
            }
            return null;
        }
        public IRow NextRow() { return Next(); }
        public IFeature NextFeature() { return Next(); }
        public void UpdateRow(IRow Row) { source.Store((RowClass)Row); }
        public void DeleteRow() { source.Delete(oids[position]); }
        public object InsertRow(IRowBuffer buffer) { return source.Insert(((RowClass)buffer).Values); }
        public object InsertFeature(IFeatureBuffer buffer) { return source.Insert(((RowClass)buffer).Values); }
        /// <summary>
        /// Nothing is buffered in this stub: each InsertRow writes the file at once, so Flush has
        /// nothing to do. In ArcObjects, buffered inserts reach the table on Flush.
        /// </summary>
        public void Flush() { }
    }

    public class SelectionSetClass : ISelectionSet
    {
        public readonly RowSource Source;
        public readonly List<int> OIDs = new List<int>();
        public SelectionSetClass(RowSource source) { Source = source; }
        public int Count { get { return OIDs.Count; } }
        public void Add(int OID) { if (!OIDs.Contains(OID)) OIDs.Add(OID); }
        public void Search(IQueryFilter QueryFilter, bool Recycling, out ICursor Cursor) { Cursor = new CursorClass(Source, Source.Matching(QueryFilter, OIDs)); }
    }

    public enum WorkspaceKind { FileGDB, Shapefile, TextFile, Raster }

    /// <summary>A folder of datasets.</summary>
    public class WorkspaceClass : IWorkspace, IWorkspace2, IFeatureWorkspace, IDataset
    {
        public const string Extension = ".tab";
        public WorkspaceClass(string path, WorkspaceKind kind) { PathName = path.TrimEnd('\\', '/'); Kind = kind; }

        public string PathName { get; private set; }
        public WorkspaceKind Kind { get; private set; }
        public string Name { get { return System.IO.Path.GetFileName(PathName); } }
        public IWorkspace Workspace { get { return this; } }
        public void Delete() { throw new COMException("A workspace can't be deleted here"); }

        IEnumerable<TableClass> All()
        {
            return Directory.GetFiles(PathName, "*" + Extension).OrderBy(f => f, StringComparer.Ordinal)
                .Select(f => TableClass.Open(this, System.IO.Path.GetFileNameWithoutExtension(f)));
        }

        [IndexerName("Datasets")]
        public IEnumDataset this[esriDatasetType DatasetType]
        {
            // Any type other than esriDTTable lists the classes that have a shape field, so a
            // request for feature datasets also yields feature classes here.
            get { return new EnumDatasetClass(All().Where(t => (t.ShapeIndex < 0) == (DatasetType == esriDatasetType.esriDTTable)).ToList()); }
        }

        /// <summary>
        /// The dataset type is ignored, so any dataset file of that name counts; ArcObjects checks
        /// for a dataset of the given type.
        /// </summary>
        bool IWorkspace2.this[esriDatasetType Type, string Name] { get { return File.Exists(System.IO.Path.Combine(PathName, Name + Extension)); } }

        public virtual ITable OpenTable(string Name) { return TableClass.Open(this, Name); }
        public IFeatureClass OpenFeatureClass(string Name) { return TableClass.Open(this, Name); }

        public ITable CreateTable(string Name, IFields Fields, UID CLSID, UID EXTCLSID, string ConfigKeyword)
        {
            return TableClass.Create(this, Name, (FieldsClass)Fields);
        }

        /// <summary>
        /// CLSID, EXTCLSID, FeatureType, ShapeFieldName and ConfigKeyword are ignored by this stub;
        /// the shape field is the first geometry field in the schema.
        /// </summary>
        public IFeatureClass CreateFeatureClass(string Name, IFields Fields, UID CLSID, UID EXTCLSID, esriFeatureType FeatureType, string ShapeFieldName, string ConfigKeyword)
        {
            return TableClass.Create(this, Name, (FieldsClass)Fields);
        }
    }

    public class EnumDatasetClass : IEnumDataset
    {
        readonly List<TableClass> items;
        int position;
        public EnumDatasetClass(List<TableClass> items) { this.items = items; }
        public IDataset Next() { return position < items.Count ? items[position++] : null; }
        public void Reset() { position = 0; }
    }

    /// <summary>Opens folders of one kind as workspaces.</summary>
    public abstract class WorkspaceFactoryBase : IWorkspaceFactory
    {
        protected abstract WorkspaceKind Kind { get; }
        public virtual IWorkspace OpenFromFile(string fileName, int hWnd)
        {
            if (!IsWorkspace(fileName)) throw new COMException("Not a workspace: " + fileName);
            return Kind == WorkspaceKind.TextFile ? new TextFileWorkspace(fileName) : new WorkspaceClass(fileName, Kind);
        }
        public IWorkspace Open(IPropertySet ConnectionProperties, int hWnd) { return OpenFromFile((string)ConnectionProperties.GetProperty("DATABASE"), hWnd); }
        public bool IsWorkspace(string fileName) { return Directory.Exists(fileName.TrimEnd('\\', '/')) && (Kind == WorkspaceKind.FileGDB) == fileName.TrimEnd('\\', '/').EndsWith(".gdb", StringComparison.OrdinalIgnoreCase); }
    }

    /// <summary>A folder of comma-separated text files, each read as a table with a header row.</summary>
    public class TextFileWorkspace : WorkspaceClass
    {
        public TextFileWorkspace(string path) : base(path, WorkspaceKind.TextFile) { }
        public override ITable OpenTable(string Name) { return TextTable.Read(this, System.IO.Path.Combine(PathName, Name)); }
    }

    /// <summary>A read-only table over a comma-separated text file; numbers become doubles.</summary>
    public class TextTable : RowSource, ITable, IDataset
    {
        readonly string name;
        readonly FieldsClass fields = new FieldsClass();
        readonly List<object[]> rows = new List<object[]>();
        readonly WorkspaceClass owner;

        TextTable(WorkspaceClass owner, string name) { this.owner = owner; this.name = name; }

        public static TextTable Read(WorkspaceClass owner, string path)
        {
            var lines = File.ReadAllLines(path).Where(l => l.Trim().Length > 0).ToList();
            var table = new TextTable(owner, System.IO.Path.GetFileName(path));
            table.fields.List.Add(new FieldClass("OID", esriFieldType.esriFieldTypeOID));
            var header = Split(lines[0]);
            var data = lines.Skip(1).Select(Split).ToList();
            for (int c = 0; c < header.Count; c++)
            {
                double d;
                bool numeric = data.All(r => c >= r.Count || r[c].Length == 0 || double.TryParse(r[c], NumberStyles.Float, CultureInfo.InvariantCulture, out d));
                table.fields.List.Add(new FieldClass(header[c].Length == 0 ? "Field" + (c + 1) : header[c], numeric ? esriFieldType.esriFieldTypeDouble : esriFieldType.esriFieldTypeString));
            }
            for (int r = 0; r < data.Count; r++)
            {
                var values = new object[header.Count + 1];
                values[0] = r + 1;
                for (int c = 0; c < header.Count; c++)
                {
                    string cell = c < data[r].Count ? data[r][c] : "";
                    values[c + 1] = cell.Length == 0 ? DBNull.Value : TableClass.Coerce(cell, table.fields.List[c + 1].Type);
                }
                table.rows.Add(values);
            }
            return table;
        }

        static List<string> Split(string line) { return line.Split(',').Select(s => s.Trim().Trim('"').Trim()).ToList(); }

        public override string Name { get { return name; } }
        public override FieldsClass FieldList { get { return fields; } }
        public override IEnumerable<int> OIDs { get { return Enumerable.Range(1, rows.Count); } }
        public override object[] Values(int oid) { return oid >= 1 && oid <= rows.Count ? rows[oid - 1] : null; }
        public IWorkspace Workspace { get { return owner; } }
        public void Delete() { throw new COMException("A text file table can't be deleted here"); }
    }

    /// <summary>
    /// Where clauses of the forms the code writes: comparisons of a field with a number or a quoted
    /// string (= &lt;&gt; &gt; &gt;= &lt; &lt;=), joined by AND and OR, with parentheses.
    /// </summary>
    public static class Where
    {
        /// <summary>
        /// Clauses using LIKE, IN, IS NULL, NOT or functions fail in this stub, while the
        /// geodatabase's SQL accepts them.
        /// </summary>
        public static Func<Func<string, object>, bool> Parse(string clause)
        {
            var tokens = Tokens(clause);
            int pos = 0;
            var result = Or(tokens, ref pos);
            if (pos != tokens.Count) throw new COMException("Bad where clause: " + clause);
            return result;
        }

        static List<string> Tokens(string s)
        {
            var tokens = new List<string>();
            for (int i = 0; i < s.Length;)
            {
                char c = s[i];
                if (char.IsWhiteSpace(c)) { i++; continue; }
                int start = i;
                if (c == '\'' || c == '"')
                {
                    i = s.IndexOf(c, i + 1) + 1;
                    if (i == 0) throw new COMException("Unclosed quote in where clause: " + s);
                }
                else if ("<>=".IndexOf(c) >= 0) { i++; while (i < s.Length && "<>=".IndexOf(s[i]) >= 0) i++; }
                else if (c == '(' || c == ')') i++;
                else while (i < s.Length && !char.IsWhiteSpace(s[i]) && "<>=()'\"".IndexOf(s[i]) < 0) i++;
                tokens.Add(s.Substring(start, i - start));
            }
            return tokens;
        }

        static Func<Func<string, object>, bool> Or(List<string> t, ref int pos)
        {
            var left = And(t, ref pos);
            while (pos < t.Count && t[pos].Equals("OR", StringComparison.OrdinalIgnoreCase))
            {
                pos++;
                var l = left; var r = And(t, ref pos);
                left = row => l(row) || r(row);
            }
            return left;
        }

        static Func<Func<string, object>, bool> And(List<string> t, ref int pos)
        {
            var left = Term(t, ref pos);
            while (pos < t.Count && t[pos].Equals("AND", StringComparison.OrdinalIgnoreCase))
            {
                pos++;
                var l = left; var r = Term(t, ref pos);
                left = row => l(row) && r(row);
            }
            return left;
        }

        static Func<Func<string, object>, bool> Term(List<string> t, ref int pos)
        {
            if (t[pos] == "(")
            {
                pos++;
                var inner = Or(t, ref pos);
                pos++;
                return inner;
            }
            string field = t[pos++].Trim('"'), op = t[pos++], literal = t[pos++];
            object value = literal.StartsWith("'") ? (object)literal.Trim('\'') : double.Parse(literal, CultureInfo.InvariantCulture);
            return row =>
            {
                object v = row(field);
                if (v == null || v is DBNull) return false;
                int cmp = value is string ? string.CompareOrdinal(Convert.ToString(v, CultureInfo.InvariantCulture), (string)value) : Convert.ToDouble(v, CultureInfo.InvariantCulture).CompareTo((double)value);
                switch (op)
                {
                    case "=": return cmp == 0;
                    case "<>": return cmp != 0;
                    case ">": return cmp > 0;
                    case ">=": return cmp >= 0;
                    case "<": return cmp < 0;
                    case "<=": return cmp <= 0;
                    default: throw new COMException("Unknown operator " + op);
                }
            };
        }
    }
}
