// Stand-in for the ArcObjects Geodatabase library: only the types and members this project's code calls.
// The classes that do the work are in Data.cs (tables, rows, cursors), Join.cs and Network.cs.
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Geodatabase
{
    public enum esriElementType { esriETNone = 0, esriETJunction = 1, esriETEdge = 2 }
    public enum esriTopologyRuleType { esriTRTAny = 1 }
    /// <summary>
    /// Ends at Geometry: the library's Blob, Raster, GUID, GlobalID and XML field types have no
    /// member here, so casting one of those values gives an unnamed enum value.
    /// </summary>
    public enum esriFieldType { esriFieldTypeSmallInteger = 0, esriFieldTypeInteger = 1, esriFieldTypeSingle = 2, esriFieldTypeDouble = 3, esriFieldTypeString = 4, esriFieldTypeDate = 5, esriFieldTypeOID = 6, esriFieldTypeGeometry = 7 }
    /// <summary>
    /// Only simple and network feature types are here: the library's annotation and dimension
    /// feature types are missing.
    /// </summary>
    public enum esriFeatureType { esriFTSimple = 1, esriFTSimpleJunction = 7, esriFTSimpleEdge = 8, esriFTComplexJunction = 9, esriFTComplexEdge = 10 }
    public enum esriSelectionType { esriSelectionTypeIDSet = 1, esriSelectionTypeSnapshot = 2, esriSelectionTypeHybrid = 3 }
    public enum esriSelectionOption { esriSelectionOptionNormal = 1, esriSelectionOptionOnlyOne = 2, esriSelectionOptionEmpty = 3 }
    /// <summary>
    /// The numbers match the library's, but its IndexIntersects, Touches, Overlaps, Crosses and
    /// Relation members are absent.
    /// </summary>
    public enum esriSpatialRelEnum { esriSpatialRelUndefined = 0, esriSpatialRelIntersects = 1, esriSpatialRelEnvelopeIntersects = 2, esriSpatialRelContains = 8, esriSpatialRelWithin = 7 }
    public enum esriRelCardinality { esriRelCardinalityOneToOne = 1, esriRelCardinalityOneToMany = 2, esriRelCardinalityManyToMany = 3 }
    public enum esriDatasetType { esriDTFeatureDataset = 4, esriDTFeatureClass = 5, esriDTTable = 10 }

    [ComImport, Guid("1B48D3C7-FB83-48D3-B13B-8997F8A879BF")] public interface ITopologyErrorFeature { }
    [ComImport, Guid("141C2A44-40BE-4B19-8304-7726A39D8806")] public interface ITopologyGraph { }
    [ComImport, Guid("45AD2970-DE56-4211-92C4-4455F591DDBA")] public interface IGeometricNetworkName { }
    [ComImport, Guid("EF29AE08-D678-4D5A-9C34-75A2CC61FCC1")] public interface IEnumNameMapping { }
    [ComImport, Guid("52078BBB-60EB-44E1-B6C6-1F1DBA03523B")] public interface IEnumInvalidObject { }

    [ComImport, Guid("C3FD8BC2-AB9F-447A-ABCF-72C0A4AC3582")]
    public interface IField
    {
        string Name { get; }
        string AliasName { get; }
        esriFieldType Type { get; }
        bool Editable { get; }
    }

    [ComImport, Guid("8ABEF86D-A7AD-4E1F-ADD9-A15BA14B34EA")]
    public interface IFieldEdit : IField
    {
        new string Name { get; set; }
        new string AliasName { get; set; }
        new esriFieldType Type { get; set; }
    }

    [ComImport, Guid("86A1B37B-7C78-4A61-936E-93D78ECD2CD2"), CoClass(typeof(FieldClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface Field : IField { }

    [ComImport, Guid("9EA28C41-9877-4681-A5C0-5AB80F5B07C6")]
    public interface IFields
    {
        int FieldCount { get; }
        [IndexerName("Field")] IField this[int index] { get; }
        int FindField(string Name);
    }

    [ComImport, Guid("5A67DFBA-9D01-4325-A69C-97FD4F808B75")]
    public interface IFieldsEdit : IFields
    {
        void AddField(IField Field);
    }

    [ComImport, Guid("B2C2C5BE-76E9-4D5E-BAA6-CB4FD0AAC601"), CoClass(typeof(FieldsClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface Fields : IFields { }

    [ComImport, Guid("72B96B05-E6D3-4C50-83C7-C7EE2B6F7B0B")]
    public interface IIndex
    {
        string Name { get; }
        IFields Fields { get; }
        bool IsAscending { get; }
    }

    [ComImport, Guid("652A1B75-424E-4E04-A87D-34B27C81C649")]
    public interface IIndexEdit
    {
        string Name { get; set; }
        IFields Fields { get; set; }
        bool IsAscending { get; set; }
    }

    [ComImport, Guid("68FA8C82-D1D2-4662-995A-584FAC1BDD80"), CoClass(typeof(IndexClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface Index : IIndex { }

    [ComImport, Guid("34DEC11A-14B4-44DF-A4D1-490415B9D29C")]
    public interface IIndexes
    {
        int IndexCount { get; }
        [IndexerName("Index")] IIndex this[int index] { get; }
    }

    [ComImport, Guid("5688D5E4-F3DF-4B3D-9EDA-6CBFBB2BB0FA")]
    public interface IQueryFilter
    {
        string WhereClause { get; set; }
        void AddField(string fieldName);
    }

    [ComImport, Guid("BB7EF599-5223-4EBB-BDC8-6BF1397EDA3E"), CoClass(typeof(QueryFilterClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface QueryFilter : IQueryFilter { }

    [ComImport, Guid("22ABCE8E-7B6C-4D2E-9B94-F85C61EA63CE")]
    public interface ISpatialFilter : IQueryFilter
    {
        IGeometry Geometry { get; set; }
        string GeometryField { get; set; }
        esriSpatialRelEnum SpatialRel { get; set; }
        [IndexerName("OutputSpatialReference")] ISpatialReference this[string fieldName] { get; set; }
    }

    [ComImport, Guid("1A978F81-F6D6-4152-840E-379077CA84A3"), CoClass(typeof(SpatialFilterClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface SpatialFilter : ISpatialFilter { }

    [ComImport, Guid("7C872B10-28D1-471B-B250-F897B4221A86")]
    public interface IRowBuffer
    {
        IFields Fields { get; }
        [IndexerName("Value")] object this[int index] { get; set; }
    }

    [ComImport, Guid("10E984CC-76AB-4CC8-B946-C1A4A53E0AFB")]
    public interface IRow : IRowBuffer
    {
        int OID { get; }
        ITable Table { get; }
        void Store();
        void Delete();
    }

    [ComImport, Guid("45618EEF-7443-47F5-9612-1BA3E689F80A")]
    public interface IObject : IRow
    {
        IObjectClass Class { get; }
    }

    [ComImport, Guid("70605C20-187B-4EA4-8E51-6728782261AD")]
    public interface IFeature : IObject
    {
        IGeometry Shape { get; set; }
        IGeometry ShapeCopy { get; }
        IEnvelope Extent { get; }
        esriFeatureType FeatureType { get; }
    }

    [ComImport, Guid("C1CA0902-4D07-4502-B67E-156410876DF3")]
    public interface IFeatureBuffer : IRowBuffer
    {
        IGeometry Shape { get; set; }
    }

    [ComImport, Guid("A40B9BB7-68F0-4E99-86A6-430523A41655")]
    public interface ICursor
    {
        IFields Fields { get; }
        int FindField(string Name);
        IRow NextRow();
        void UpdateRow(IRow Row);
        void DeleteRow();
        object InsertRow(IRowBuffer buffer);
        void Flush();
    }

    [ComImport, Guid("4782542F-41FC-464C-A9A4-81B8FFA78AB3")]
    public interface IFeatureCursor
    {
        IFields Fields { get; }
        int FindField(string Name);
        IFeature NextFeature();
        object InsertFeature(IFeatureBuffer buffer);
        void Flush();
    }

    [ComImport, Guid("47A3765F-1D3A-4FBD-8459-3C86BB912722")]
    public interface ISelectionSet
    {
        int Count { get; }
        void Search(IQueryFilter QueryFilter, bool Recycling, out ICursor Cursor);
        void Add(int OID);
    }

    [ComImport, Guid("3E467918-A3F5-4B33-BA69-C9FE8D76E84E")]
    public interface IClass
    {
        IFields Fields { get; }
        int FindField(string Name);
        IIndexes Indexes { get; }
        void AddIndex(IIndex Index);
    }

    [ComImport, Guid("AB8943C9-CE91-4881-A79D-A51E2D8852F8")]
    public interface ITable : IClass
    {
        ICursor Search(IQueryFilter QueryFilter, bool Recycling);
        ICursor Update(IQueryFilter QueryFilter, bool Recycling);
        ICursor Insert(bool useBuffering);
        int RowCount(IQueryFilter QueryFilter);
        IRowBuffer CreateRowBuffer();
        IRow CreateRow();
        void DeleteSearchedRows(IQueryFilter QueryFilter);
        ISelectionSet Select(IQueryFilter QueryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer);
    }

    [ComImport, Guid("A8322B20-47AA-4B29-BFFC-989D709C5C2A")]
    public interface IObjectClass : IClass
    {
        int ObjectClassID { get; }
        string AliasName { get; }
    }

    [ComImport, Guid("C548D17E-508F-4E41-BFBC-4F1D25AA535B")]
    public interface IFeatureClass : IObjectClass
    {
        int FeatureClassID { get; }
        esriFeatureType FeatureType { get; }
        esriGeometryType ShapeType { get; }
        string ShapeFieldName { get; }
        IFeatureDataset FeatureDataset { get; }
        int FeatureCount(IQueryFilter QueryFilter);
        IFeatureCursor Search(IQueryFilter filter, bool Recycling);
        IFeatureCursor Update(IQueryFilter filter, bool Recycling);
        IFeatureCursor Insert(bool useBuffering);
        ISelectionSet Select(IQueryFilter QueryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer);
        IFeature CreateFeature();
        IFeatureBuffer CreateFeatureBuffer();
    }

    [ComImport, Guid("35C1DAB6-18DD-4206-8CEE-69FB9F067424")]
    public interface IDataset
    {
        string Name { get; }
        IWorkspace Workspace { get; }
        void Delete();
    }

    [ComImport, Guid("1931DCE5-2886-4F23-A538-AB576026688C")] public interface IFeatureDataset : IDataset { }

    [ComImport, Guid("BB269D31-B6A3-44E4-8410-A788091AB043")]
    public interface IGeoDataset
    {
        IEnvelope Extent { get; }
        ISpatialReference SpatialReference { get; }
    }

    [ComImport, Guid("9D019C5E-9F0E-4C6A-AE7A-DE9A29594B64")]
    public interface IEnumDataset
    {
        IDataset Next();
        void Reset();
    }

    [ComImport, Guid("769884AC-0709-4380-B6BA-7157575CD48C")]
    public interface IWorkspace
    {
        string PathName { get; }
        [IndexerName("Datasets")] IEnumDataset this[esriDatasetType DatasetType] { get; }
    }

    [ComImport, Guid("B035034F-EAB1-4877-876A-177D688D0AF3")]
    public interface IWorkspace2
    {
        [IndexerName("NameExists")] bool this[esriDatasetType Type, string Name] { get; }
    }

    [ComImport, Guid("CCBE1064-C122-4720-B2D1-F8B6C61BB180")]
    public interface IFeatureWorkspace
    {
        ITable OpenTable(string Name);
        IFeatureClass OpenFeatureClass(string Name);
        ITable CreateTable(string Name, IFields Fields, UID CLSID, UID EXTCLSID, string ConfigKeyword);
        IFeatureClass CreateFeatureClass(string Name, IFields Fields, UID CLSID, UID EXTCLSID, esriFeatureType FeatureType, string ShapeFieldName, string ConfigKeyword);
    }

    [ComImport, Guid("FA8860A2-5610-4D6D-9DE3-89979B92D1E2")]
    public interface IWorkspaceFactory
    {
        IWorkspace OpenFromFile(string fileName, int hWnd);
        IWorkspace Open(IPropertySet ConnectionProperties, int hWnd);
        bool IsWorkspace(string fileName);
    }

    [ComImport, Guid("B8636DF3-1218-4F13-B3DB-153D2591C04E")]
    public interface IEnumFeature
    {
        IFeature Next();
        void Reset();
    }

    [ComImport, Guid("F221B540-268C-41B6-B926-816E79045B9F")]
    public interface IEnumFeatureSetup
    {
        bool AllFields { get; set; }
    }

    [ComImport, Guid("24796CD9-7484-4CEA-B4C5-7A487EB11678")]
    public interface IRelationshipClass
    {
        IObjectClass OriginClass { get; }
        IObjectClass DestinationClass { get; }
        ISet GetObjectsRelatedToObject(IObject anObject);
    }

    [ComImport, Guid("DB79D814-F4A8-4BBB-8AB9-58A3178C2491")]
    public interface IMemoryRelationshipClassFactory
    {
        IRelationshipClass Open(string Name, IObjectClass OriginClass, string OriginPrimaryKey, IObjectClass DestinationClass, string OriginForeignKey, string forwardPathLabel, string backwardPathLabel, esriRelCardinality Cardinality);
    }

    [ComImport, Guid("E4DA78B1-66B1-4081-AD74-702397EF4CBD"), CoClass(typeof(MemoryRelationshipClassFactoryClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public interface MemoryRelationshipClassFactory : IMemoryRelationshipClassFactory { }

    [ComImport, Guid("C067505D-4C50-443E-B775-404DFAECF349")] public interface IRelQueryTable { }

    [ComImport, Guid("072FBF0C-AFDF-4E30-8174-0C3286BB21F2")]
    public interface IRelQueryTableFactory
    {
        ITable Open(IRelationshipClass RelationshipClass, bool joinForward, IQueryFilter srcQueryFilter, ISelectionSet srcSelectionSet, string TargetColumns, bool DoNotPushJoinToDB, bool LeftOuterJoin);
    }

    [ComImport, Guid("7DFBFBFC-197A-47A5-8B89-F69E8046E8EE"), CoClass(typeof(RelQueryTableFactoryClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public interface RelQueryTableFactory : IRelQueryTableFactory { }

    [ComImport, Guid("E46D6FD8-911E-47AE-8EAB-942399E174BA")]
    public interface IFeatureClassDescriptor
    {
        void Create(IFeatureClass FeatureClass, IQueryFilter QueryFilter, string fieldName);
    }

    /// <summary>Names a feature class and a value field, as a raster conversion source.</summary>
    public class FeatureClassDescriptorClass : IFeatureClassDescriptor
    {
        public IFeatureClass FeatureClass;
        public string FieldName;
        /// <summary>
        /// The QueryFilter argument is ignored: the library's descriptor limits the source to the
        /// features the filter selects, while this one keeps every feature of the class and only
        /// stores the class and the field name.
        /// </summary>
        public void Create(IFeatureClass FeatureClass, IQueryFilter QueryFilter, string fieldName) { this.FeatureClass = FeatureClass; FieldName = fieldName; }
    }

    [ComImport, Guid("22C0C111-179A-4728-ADA0-1D56CB97A2CA")]
    public interface IEnumNetEID
    {
        int Count { get; }
        int Next();
        void Reset();
        esriElementType ElementType { get; }
    }

    [ComImport, Guid("4980FB44-C6E3-4F2D-8E30-0B326B2351E0")]
    public interface IEnumNetEIDBuilder
    {
        INetwork Network { get; set; }
        esriElementType ElementType { get; set; }
        void Add(int EID);
    }

    [ComImport, Guid("9A29C611-7998-4AE0-A6E5-8F178916F5A3"), CoClass(typeof(EnumNetEIDArrayClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public interface EnumNetEIDArray : IEnumNetEID { }

    [ComImport, Guid("672E1579-CFAD-4A88-B44E-4FAA20B5825C")] public interface INetwork { }

    [ComImport, Guid("F853B0F6-956C-4243-BFD0-079F4B5146EA")]
    public interface INetElements
    {
        bool IsValidElement(int EID, esriElementType ElementType);
        void QueryIDs(int EID, esriElementType ElementType, out int UserClassID, out int UserID, out int UserSubID);
        IEnumNetEID GetEIDs(int UserClassID, int UserID, esriElementType ElementType);
    }

    [ComImport, Guid("A9856A87-6098-437D-8EDD-954414998502")] public interface INetWeight { }

    [ComImport, Guid("94634F3F-D72B-45E9-91FB-46D0126306C2")]
    public interface INetSchema
    {
        [IndexerName("WeightByName")] INetWeight this[string WeightName] { get; }
    }

    [ComImport, Guid("C95878DE-36C4-4D34-8E9E-0B44408060F3")] public interface IUtilityNetwork { }

    [ComImport, Guid("7C075CB7-F717-4167-8D77-68DB9AEC3DBC")]
    public interface IGeometricNetwork
    {
        INetwork Network { get; }
    }

    /// <summary>The progress source interface whose events 001 delivers; its id is the one 001 asks the container for.</summary>
    [ComImport, Guid("29D3B6DD-3917-11D2-AADF-00C04FA33C20"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IFeatureProgress
    {
        string FeatureClassName { set; }
        bool IsCancelled { get; }
        int MaxFeatures { set; }
        int MinFeatures { set; }
        int Position { set; }
        int StepValue { set; }
        void Step();
    }
}
