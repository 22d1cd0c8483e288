// Stand-in for the ArcObjects Carto library: only the types and members this project's code calls.
// The map, its layers, selections, joins and renderers; the map draws itself with System.Drawing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using Nts = NetTopologySuite.Geometries;

namespace ESRI.ArcGIS.Carto
{
    /// <summary>
    /// Imitates the ArcObjects map, layers and renderers, drawing with System.Drawing. MapClass
    /// keeps its layers top first and draws them bottom up, and the host's DrawExtra handler draws
    /// last. Each FeatureLayerClass hands the features of its display table to its renderer, then
    /// outlines its selected features in cyan. A layer joined through a relationship class reads
    /// fields, searches and identifies through the join, while selection still works on the plain
    /// feature class.
    /// </summary>
    public enum esriViewDrawPhase { esriViewNone = 0, esriViewBackground = 1, esriViewGeography = 2, esriViewGeoSelection = 4, esriViewGraphics = 8, esriViewGraphicSelection = 16, esriViewForeground = 32 }
    public enum esriJoinType { esriLeftInnerJoin = 0, esriLeftOuterJoin = 1 }
    public enum esriSelectionResultEnum { esriSelectionResultNew = 0, esriSelectionResultAdd = 1, esriSelectionResultSubtract = 2, esriSelectionResultAnd = 3 }

    [ComImport, Guid("48E03ED3-3A8A-4056-BA56-77C9BB9A9955")] public interface IElement { }
    [ComImport, Guid("1299C2E8-940B-40A9-8EE6-B5A9042E152D")] public interface IEnumElement { }
    [ComImport, Guid("51FAA026-11E2-4F4F-A2E1-1FFCE16EADAD")] public interface IFeatureIDSet { }
    [ComImport, Guid("3A4F4C86-D6DB-4FF0-9F28-A0367B51B594")] public interface IGraphicsContainer { }
    [ComImport, Guid("7BFB5C99-5F10-42BE-B84B-86BA87E44670")] public interface ISelection { }

    [ComImport, Guid("A584BD15-E8F9-48FD-9C65-4AB983A28D48")]
    public interface ILayer
    {
        string Name { get; set; }
        bool Visible { get; set; }
    }

    [ComImport, Guid("28DC37FE-3759-4508-9917-9841928D077C")]
    public interface IFeatureLayer : ILayer
    {
        IFeatureClass FeatureClass { get; set; }
        bool Selectable { get; set; }
        IFeatureCursor Search(IQueryFilter QueryFilter, bool Recycling);
    }

    [ComImport, Guid("89AD4874-73D3-418A-A1A6-7D92CF424B3A")]
    public interface IGeoFeatureLayer : IFeatureLayer
    {
        IFeatureRenderer Renderer { get; set; }
        IFeatureClass DisplayFeatureClass { get; }
    }

    [ComImport, Guid("2E85AC46-7638-479D-84DF-443E7BF25462"), CoClass(typeof(FeatureLayerClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface FeatureLayer : IGeoFeatureLayer { }

    [ComImport, Guid("61EDAF58-7482-4183-BDFC-03723A1DCC0A")]
    public interface IFeatureSelection
    {
        ISelectionSet SelectionSet { get; set; }
        void SelectFeatures(IQueryFilter Filter, esriSelectionResultEnum Method, bool justOne);
        void Clear();
    }

    [ComImport, Guid("4EA9599A-B680-46C2-BD7F-39531DD82B59")]
    public interface IDisplayRelationshipClass
    {
        IRelationshipClass RelationshipClass { get; }
        void DisplayRelationshipClass(IRelationshipClass relClass, esriJoinType JoinType);
    }

    [ComImport, Guid("66DF34A7-4A45-4044-97C2-E9EC4DF96DB3")]
    public interface ILegendGroup
    {
        bool Visible { get; set; }
    }

    [ComImport, Guid("810E42AA-E167-490E-9D78-B2C484773B3B"), CoClass(typeof(LegendGroupClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface LegendGroup : ILegendGroup { }
    public class LegendGroupClass : LegendGroup { public bool Visible { get; set; } = true; }

    [ComImport, Guid("D4691D96-FE37-476F-82F4-1181D0DF7A86")]
    public interface ILegendInfo
    {
        int LegendGroupCount { get; }
        [IndexerName("LegendGroup")] ILegendGroup this[int index] { get; }
    }

    [ComImport, Guid("3CB9D500-AFD8-43ED-AA6D-BB9929075288")]
    public interface IRowIdentifyObject
    {
        IRow Row { get; }
    }

    [ComImport, Guid("8105A10D-5AA7-444E-B5B2-EEB5278B18F9")] public interface IFeatureIdentifyObj { }

    public class FeatureIdentifyObjClass : IFeatureIdentifyObj, IRowIdentifyObject
    {
        public IRow Row { get; set; }
    }

    [ComImport, Guid("4914F978-FA2A-4C68-B107-14643B569DC2")]
    public interface IIdentify2
    {
        IArray Identify(IGeometry pGeom, ITrackCancel pTrackCancel);
    }

    [ComImport, Guid("440B3198-2496-44F0-955C-BC68DE0D178C")]
    public interface IEnumLayer
    {
        ILayer Next();
        void Reset();
    }

    public class EnumLayerClass : IEnumLayer
    {
        readonly List<ILayer> layers;
        int position;
        public EnumLayerClass(IEnumerable<ILayer> layers) { this.layers = layers.ToList(); }
        public ILayer Next() { return position < layers.Count ? layers[position++] : null; }
        public void Reset() { position = 0; }
    }

    [ComImport, Guid("A3BF9AE4-86F1-415F-9953-2A2DD9E0BD6C")]
    public interface ICompositeLayer
    {
        int Count { get; }
        [IndexerName("Layer")] ILayer this[int index] { get; }
    }

    [ComImport, Guid("69F3E6D3-D78E-4659-9227-254660AF4B71")] public interface IGroupLayer : ILayer { }

    [ComImport, Guid("FCB94AFD-53F5-4CCF-8657-A9C3F13E90F4")]
    public interface ILayerFactory
    {
        string get_PublicName();
        string get_LayerCategory();
        IEnumLayer LoadLayers();
        bool get_CanCreate(object inputObject);
        IEnumLayer Create(object inputObject);
    }

    [ComImport, Guid("B534A506-3B2B-4D74-8FFA-8104E1B0EC40")]
    public interface IFeatureRenderer
    {
        bool CanRender(IFeatureClass featClass, IDisplay Display);
        void PrepareFilter(IFeatureClass fc, IQueryFilter queryFilter);
        void Draw(IFeatureCursor Cursor, esriDrawPhase DrawPhase, IDisplay Display, ITrackCancel TrackCancel);
        ISymbol get_SymbolByFeature(IFeature Feature);
        bool get_RenderPhase(esriDrawPhase DrawPhase);
        IFeatureIDSet ExclusionSet { set; }
    }

    [ComImport, Guid("C48DE217-1214-4CFF-946E-6E093FF9E88F")]
    public interface IClassBreaksRenderer
    {
        string Field { get; set; }
        int BreakCount { get; set; }
        [IndexerName("Break")] double this[int index] { get; set; }
    }

    [ComImport, Guid("BD9D2FEB-4B85-416E-9E95-5EC93820491E")]
    public interface IChartRenderer
    {
        ISymbol ChartSymbol { get; set; }
        ISymbol BaseSymbol { get; set; }
        string Label { get; set; }
        bool UseOverposter { get; set; }
        void CreateLegend();
    }

    [ComImport, Guid("EDE618C5-56A0-49AC-97D1-6E134F09EB3B"), CoClass(typeof(ChartRendererClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ChartRenderer : IChartRenderer { }

    [ComImport, Guid("F1ABF9BC-23B1-4C7C-9B26-D0D5E543CCEF")]
    public interface IRendererFields
    {
        void AddField(string Name, string Alias);
        [IndexerName("FieldAlias")] string this[int index] { get; set; }
    }

    [ComImport, Guid("88C637FE-38F7-4570-9150-60A007DC08E1")]
    public interface IDataExclusion
    {
        string ExclusionClause { get; set; }
    }

    /// <summary>A display the renderers draw on: a System.Drawing surface and the transformation to it.</summary>
    public class PaintDisplay : IDisplay
    {
        public Graphics Graphics;
        public DisplayTransformationClass Transformation;
    }

    /// <summary>What the renderers share: drawing each feature in the colour its symbol gives.</summary>
    public abstract class RendererBase : IFeatureRenderer
    {
        public bool CanRender(IFeatureClass featClass, IDisplay Display) { return true; }
        public void PrepareFilter(IFeatureClass fc, IQueryFilter queryFilter) { }
        public bool get_RenderPhase(esriDrawPhase DrawPhase) { return DrawPhase == esriDrawPhase.esriDPGeography; }
        /// <summary>
        /// The exclusion set is dropped, so every feature is drawn, unlike ArcObjects, where
        /// excluded features are left out of the drawing.
        /// </summary>
        public IFeatureIDSet ExclusionSet { set { } }
        public abstract ISymbol get_SymbolByFeature(IFeature Feature);

        public void Draw(IFeatureCursor Cursor, esriDrawPhase DrawPhase, IDisplay Display, ITrackCancel TrackCancel)
        {
            var display = (PaintDisplay)Display;
            for (var f = (RowClass)Cursor.NextFeature(); f != null; f = (RowClass)Cursor.NextFeature())
            {
                var shape = f.Values[f.Source.ShapeIndex] as Nts.Geometry;
                if (shape == null) continue;
                var symbol = get_SymbolByFeature(f);
                Brush fill = null;
                if (symbol is IFillSymbol fs && !(symbol is ISimpleFillSymbol sfs && sfs.Style == esriSimpleFillStyle.esriSFSNull))
                    fill = new SolidBrush(RgbColorClass.ToColor(fs.Color, Color.Transparent));
                var line = fill is SolidBrush shade ? new Pen(shade.Color, 5) : Pens.Blue;
                Painter.Draw(display.Graphics, display.Transformation, shape, shape is Nts.IPuntal ? Brushes.DarkGreen : fill, shape is Nts.ILineal ? line : Pens.DimGray);
            }
        }
    }

    /// <summary>One plain symbol for every feature: an unfilled outline.</summary>
    public class SimpleRendererClass : RendererBase
    {
        /// <summary>
        /// Always gives an unfilled outline, since this stub has no symbol to set, unlike the
        /// ArcObjects simple renderer, which draws the symbol assigned to it.
        /// </summary>
        public override ISymbol get_SymbolByFeature(IFeature Feature) { return new SimpleFillSymbolClass { Style = esriSimpleFillStyle.esriSFSNull }; }
    }

    /// <summary>Classes by the value of one field: a feature falls in the first class whose break is at or above its value.</summary>
    public class ClassBreaksRendererClass : RendererBase, IClassBreaksRenderer, ILegendInfo
    {
        public readonly List<double> Breaks = new List<double>();
        public string Field { get; set; }
        public int BreakCount { get { return Breaks.Count; } set { while (Breaks.Count < value) Breaks.Add(0); Breaks.RemoveRange(value, Breaks.Count - value); } }
        [IndexerName("Break")] public double this[int index] { get { return Breaks[index]; } set { Breaks[index] = value; } }
        public int LegendGroupCount { get { return 1; } }
        ILegendGroup ILegendInfo.this[int index] { get { return legend; } }
        readonly LegendGroupClass legend = new LegendGroupClass();

        /// <summary>The class of a value, or -1 when the field is missing, null or above the last break.</summary>
        public int ClassOf(IFeature Feature)
        {
            int i = Feature.Fields.FindField(Field);
            object value = i < 0 ? null : ((IRowBuffer)Feature)[i];
            if (value == null || value is DBNull) return -1;
            double v = Convert.ToDouble(value, CultureInfo.InvariantCulture);
            return Breaks.FindIndex(b => v <= b);
        }

        /// <summary>Grey shades, lighter for lower classes.</summary>
        public override ISymbol get_SymbolByFeature(IFeature Feature)
        {
            int c = ClassOf(Feature);
            if (c < 0) return new SimpleFillSymbolClass { Style = esriSimpleFillStyle.esriSFSNull };
            int shade = 230 - 200 * c / Math.Max(1, Breaks.Count - 1);
            return new SimpleFillSymbolClass { Color = new RgbColorClass { Red = shade, Green = shade, Blue = shade } };
        }
    }

    /// <summary>Bar charts of several fields; drawn here with its base symbol only.</summary>
    public class ChartRendererClass : RendererBase, ChartRenderer, IRendererFields, IDataExclusion
    {
        public readonly List<string> Fields = new List<string>();
        public readonly List<string> Aliases = new List<string>();
        public ISymbol ChartSymbol { get; set; }
        public ISymbol BaseSymbol { get; set; }
        public string Label { get; set; }
        public bool UseOverposter { get; set; }
        public string ExclusionClause { get; set; }
        /// <summary>
        /// CreateLegend does nothing here, and ExclusionClause is stored but never applied when
        /// drawing. In ArcObjects the first builds the legend from the chart fields and the second
        /// leaves matching features out.
        /// </summary>
        public void CreateLegend() { }
        public void AddField(string Name, string Alias) { Fields.Add(Name); Aliases.Add(Alias); }
        [IndexerName("FieldAlias")] public string this[int index] { get { return Aliases[index]; } set { Aliases[index] = value; } }
        public override ISymbol get_SymbolByFeature(IFeature Feature) { return BaseSymbol; }
    }

    /// <summary>
    /// A layer over a feature class. Joins displayed through a relationship class make its
    /// DisplayFeatureClass a join, whose fields are named table.FIELD.
    /// </summary>
    public class FeatureLayerClass : FeatureLayer, IFeatureSelection, IDataset, IDisplayRelationshipClass, ILegendInfo, IIdentify2, IGeoDataset, ITable
    {
        IFeatureClass featureClass;
        RowSource display;
        SelectionSetClass selection;
        readonly LegendGroupClass legend = new LegendGroupClass();

        public string Name { get; set; }
        public bool Visible { get; set; } = true;
        public bool Selectable { get; set; } = true;
        public IFeatureRenderer Renderer { get; set; } = new SimpleRendererClass();
        public IRelationshipClass RelationshipClass { get; private set; }

        public IFeatureClass FeatureClass
        {
            get { return featureClass; }
            set { featureClass = value; display = (RowSource)value; selection = new SelectionSetClass((RowSource)value); RelationshipClass = null; }
        }

        public IFeatureClass DisplayFeatureClass { get { return (IFeatureClass)display; } }
        /// <summary>
        /// Recycling is ignored, unlike ArcObjects, where a recycling cursor reuses one feature
        /// object for every row it returns.
        /// </summary>
        public IFeatureCursor Search(IQueryFilter QueryFilter, bool Recycling) { return display.Search(QueryFilter); }

        /// <summary>
        /// The JoinType argument is ignored here, whereas ArcObjects keeps only features that have
        /// a match for a left inner join.
        /// </summary>
        public void DisplayRelationshipClass(IRelationshipClass relClass, esriJoinType JoinType)
        {
            RelationshipClass = relClass;
            if (relClass == null) { display = (RowSource)featureClass; return; }
            var rel = (Geodatabase.RelationshipClass)relClass;
            bool fromOrigin = rel.Origin == display || rel.Origin == (RowSource)featureClass;
            display = fromOrigin ? new Join(display, rel.OriginKey, rel.Destination, rel.DestinationKey) : new Join(display, rel.DestinationKey, rel.Origin, rel.OriginKey);
        }

        public ISelectionSet SelectionSet { get { return selection; } set { selection = (SelectionSetClass)value; } }
        public SelectionSetClass Selection { get { return selection; } }
        public void Clear() { selection.OIDs.Clear(); }

        public void SelectFeatures(IQueryFilter Filter, esriSelectionResultEnum Method, bool justOne)
        {
            var found = ((RowSource)featureClass).Matching(Filter);
            if (justOne) found = found.Take(1).ToList();
            switch (Method)
            {
                case esriSelectionResultEnum.esriSelectionResultNew: selection.OIDs.Clear(); selection.OIDs.AddRange(found); break;
                case esriSelectionResultEnum.esriSelectionResultAdd: foreach (int oid in found) selection.Add(oid); break;
                case esriSelectionResultEnum.esriSelectionResultSubtract: selection.OIDs.RemoveAll(found.Contains); break;
                default: selection.OIDs.RemoveAll(oid => !found.Contains(oid)); break;
            }
        }

        /// <summary>The layer as a table is the table it displays, joins included.</summary>
        ITable Table { get { return (ITable)display; } }
        IFields IClass.Fields { get { return Table.Fields; } }
        int IClass.FindField(string Name) { return Table.FindField(Name); }
        IIndexes IClass.Indexes { get { return Table.Indexes; } }
        void IClass.AddIndex(IIndex Index) { Table.AddIndex(Index); }
        ICursor ITable.Search(IQueryFilter QueryFilter, bool Recycling) { return Table.Search(QueryFilter, Recycling); }
        ICursor ITable.Update(IQueryFilter QueryFilter, bool Recycling) { return Table.Update(QueryFilter, Recycling); }
        ICursor ITable.Insert(bool useBuffering) { return Table.Insert(useBuffering); }
        int ITable.RowCount(IQueryFilter QueryFilter) { return Table.RowCount(QueryFilter); }
        IRowBuffer ITable.CreateRowBuffer() { return Table.CreateRowBuffer(); }
        IRow ITable.CreateRow() { return Table.CreateRow(); }
        void ITable.DeleteSearchedRows(IQueryFilter QueryFilter) { Table.DeleteSearchedRows(QueryFilter); }
        ISelectionSet ITable.Select(IQueryFilter QueryFilter, esriSelectionType selType, esriSelectionOption selOption, IWorkspace selectionContainer) { return Table.Select(QueryFilter, selType, selOption, selectionContainer); }

        public IWorkspace Workspace { get { return ((IDataset)featureClass).Workspace; } }
        public void Delete() { throw new COMException("A layer can't be deleted as a dataset"); }
        public IEnvelope Extent { get { return ((IGeoDataset)featureClass).Extent; } }
        /// <summary>
        /// Always null here, unlike ArcObjects, which gives the spatial reference of the layer's
        /// data.
        /// </summary>
        public ISpatialReference SpatialReference { get { return null; } }

        public int LegendGroupCount { get { return Renderer is ILegendInfo info ? info.LegendGroupCount : 1; } }
        [IndexerName("LegendGroup")] public ILegendGroup this[int index] { get { return Renderer is ILegendInfo info ? info[index] : legend; } }

        /// <summary>The features, as the layer displays them, whose shapes meet the geometry.</summary>
        public IArray Identify(IGeometry pGeom, ITrackCancel pTrackCancel)
        {
            var found = new ArrayClass();
            foreach (int oid in display.Matching(new SpatialFilterClass { Geometry = pGeom, SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects }))
                found.Add(new FeatureIdentifyObjClass { Row = display.Row(oid) });
            return found.Count == 0 ? null : found;
        }

        public void Draw(Graphics g, DisplayTransformationClass t)
        {
            if (!Visible || featureClass == null) return;
            Renderer.Draw(display.Search(null), esriDrawPhase.esriDPGeography, new PaintDisplay { Graphics = g, Transformation = t }, null);
            using (var pen = new Pen(Color.Cyan, 3))
                foreach (int oid in selection.OIDs)
                    if (((RowSource)featureClass).Values(oid)?[((RowSource)featureClass).ShapeIndex] is Nts.Geometry shape)
                        Painter.Draw(g, t, shape, shape is Nts.IPuntal ? Brushes.Cyan : null, pen);
        }
    }

    [ComImport, Guid("0C438128-B468-459F-8883-B2EDE3A22C5D")]
    public interface IStandaloneTable
    {
        ITable Table { get; set; }
        string Name { get; }
    }

    [ComImport, Guid("ACAC66FF-4375-4786-B9CB-3E945FA417DF"), CoClass(typeof(StandaloneTableClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface StandaloneTable : IStandaloneTable { }

    public class StandaloneTableClass : StandaloneTable
    {
        public ITable Table { get; set; }
        public string Name { get { return ((IDataset)Table).Name; } }
    }

    [ComImport, Guid("C0037643-2CC5-47A0-AD15-C8ABE3D5F73C")]
    public interface IStandaloneTableCollection
    {
        int StandaloneTableCount { get; }
        void AddStandaloneTable(IStandaloneTable table);
        void RemoveAllStandaloneTables();
    }

    [ComImport, Guid("B48FD962-0337-4C17-AEF1-032013BE5930")]
    public interface IRasterLayer : ILayer
    {
        void CreateFromDataset(ESRI.ArcGIS.DataSourcesRaster.IRasterDataset RasterDataset);
    }

    [ComImport, Guid("51EC5AA9-7053-48CF-A4AA-912562591DAD"), CoClass(typeof(RasterLayerClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface RasterLayer : IRasterLayer { }

    /// <summary>A picture drawn over its extent: the world file's, or the map's full extent.</summary>
    public class RasterLayerClass : RasterLayer
    {
        public string Name { get; set; }
        public bool Visible { get; set; } = true;
        public ESRI.ArcGIS.DataSourcesRaster.RasterDatasetClass Dataset;

        public void CreateFromDataset(ESRI.ArcGIS.DataSourcesRaster.IRasterDataset RasterDataset)
        {
            Dataset = (ESRI.ArcGIS.DataSourcesRaster.RasterDatasetClass)RasterDataset;
            Name = Path.GetFileName(Dataset.FilePath);
        }

        public void Draw(Graphics g, DisplayTransformationClass t)
        {
            if (!Visible || Dataset == null) return;
            using (var image = Image.FromFile(Dataset.FilePath))
            {
                var e = Dataset.Extent ?? t.VisibleBounds;
                var topLeft = t.ToPixel(e.XMin, e.YMax);
                var bottomRight = t.ToPixel(e.XMax, e.YMin);
                g.DrawImage(image, RectangleF.FromLTRB(topLeft.X, topLeft.Y, bottomRight.X, bottomRight.Y));
            }
        }
    }

    [ComImport, Guid("A5CA3A9D-98D9-4EE4-9649-4F57B8884DCF")]
    public interface IMap
    {
        string Name { get; set; }
        int LayerCount { get; }
        [IndexerName("Layer")] ILayer this[int index] { get; }
        IEnumLayer Layers(UID uid, bool recursive);
        void AddLayer(ILayer Layer);
        void MoveLayer(ILayer Layer, int toIndex);
        void DeleteLayer(ILayer Layer);
        ISelection FeatureSelection { get; }
        int SelectionCount { get; }
        void ClearSelection();
        void SelectByShape(IGeometry Shape, object env, bool justOne);
        ISpatialReference SpatialReference { get; }
    }

    [ComImport, Guid("8BC97184-7832-48AF-8DE8-2C05BA25215C")]
    public interface IActiveView
    {
        IScreenDisplay ScreenDisplay { get; }
        IEnvelope Extent { get; set; }
        tagRECT ExportFrame { get; }
        void Refresh();
        void PartialRefresh(esriViewDrawPhase phase, object Data, IEnvelope envelope);
        void Output(int hDC, int Dpi, ref tagRECT pixelBounds, IEnvelope VisibleBounds, ITrackCancel TrackCancel);
    }

    /// <summary>The selected features of the map's feature layers, layer by layer.</summary>
    public class EnumFeatureClass : ISelection, IEnumFeature, IEnumFeatureSetup
    {
        readonly List<IFeature> features;
        int position;
        public EnumFeatureClass(IEnumerable<IFeature> features) { this.features = features.ToList(); }
        public bool AllFields { get; set; }
        public IFeature Next() { return position < features.Count ? features[position++] : null; }
        public void Reset() { position = 0; }
    }

    /// <summary>The focus map: its layers top first, their selections, and its drawing on the screen display.</summary>
    public class MapClass : IMap, IActiveView, IStandaloneTableCollection, IGraphicsContainer
    {
        public readonly List<ILayer> LayerList = new List<ILayer>();
        public readonly List<IStandaloneTable> Tables = new List<IStandaloneTable>();
        public readonly ScreenDisplayClass Display = new ScreenDisplayClass();
        /// <summary>Drawn after the layers: the host draws its flags and barriers here.</summary>
        public event Action<Graphics, DisplayTransformationClass> DrawExtra;

        public string Name { get; set; } = "Layers";
        public int LayerCount { get { return LayerList.Count; } }
        [IndexerName("Layer")] public ILayer this[int index] { get { return LayerList[index]; } }
        /// <summary>The feature layers: the only kind of layer the code asks for.</summary>
        public IEnumLayer Layers(UID uid, bool recursive) { return new EnumLayerClass(LayerList.Where(l => l is IGeoFeatureLayer)); }
        public void AddLayer(ILayer Layer) { LayerList.Insert(0, Layer); Refresh(); }
        public void MoveLayer(ILayer Layer, int toIndex) { LayerList.Remove(Layer); LayerList.Insert(Math.Min(toIndex, LayerList.Count), Layer); Refresh(); }
        public void DeleteLayer(ILayer Layer) { LayerList.Remove(Layer); Refresh(); }
        /// <summary>
        /// Always null here, whereas in ArcObjects the map has its own spatial reference.
        /// </summary>
        public ISpatialReference SpatialReference { get { return null; } }

        IEnumerable<FeatureLayerClass> FeatureLayers { get { return LayerList.OfType<FeatureLayerClass>(); } }

        public ISelection FeatureSelection
        {
            get { return new EnumFeatureClass(FeatureLayers.SelectMany(l => l.Selection.OIDs.Select(oid => (IFeature)((RowSource)l.FeatureClass).Row(oid)).Where(f => f != null))); }
        }

        public int SelectionCount { get { return FeatureLayers.Sum(l => l.Selection.Count); } }
        public void ClearSelection() { foreach (var l in FeatureLayers) l.Clear(); }

        /// <summary>A new selection: the features of the visible, selectable layers that the shape meets.</summary>
        public void SelectByShape(IGeometry Shape, object env, bool justOne)
        {
            // The env argument is ignored, so the result is always a new selection, whereas
            // ArcObjects takes the combination method from the selection environment.
            var filter = new SpatialFilterClass { Geometry = Shape, SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects };
            foreach (var l in FeatureLayers)
            {
                if (l.Visible && l.Selectable) l.SelectFeatures(filter, esriSelectionResultEnum.esriSelectionResultNew, justOne);
                else l.Clear();
            }
        }

        public IScreenDisplay ScreenDisplay { get { return Display; } }
        /// <summary>The extent drawn: the visible bounds fitted to the panel's aspect.</summary>
        public IEnvelope Extent { get { return Display.Transformation.DrawnBounds; } set { Display.Transformation.VisibleBounds = value; Refresh(); } }
        public tagRECT ExportFrame { get { return Display.Transformation.DeviceFrame; } }
        public void Refresh() { if (Display.Surface != null) Display.Surface.Invalidate(); }
        /// <summary>
        /// Invalidates the whole panel and ignores the phase, data and envelope, which ArcObjects
        /// uses to redraw only part of the view.
        /// </summary>
        public void PartialRefresh(esriViewDrawPhase phase, object Data, IEnvelope envelope) { Refresh(); }

        /// <summary>Draws every visible layer, bottom first, then what the host adds.</summary>
        public void Draw(Graphics g, DisplayTransformationClass t)
        {
            for (int i = LayerList.Count - 1; i >= 0; i--)
            {
                if (LayerList[i] is FeatureLayerClass f) f.Draw(g, t);
                else if (LayerList[i] is RasterLayerClass r) r.Draw(g, t);
            }
            DrawExtra?.Invoke(g, t);
        }

        /// <summary>Draws the map into the device an export started, over the visible extent (or the one given).</summary>
        public void Output(int hDC, int Dpi, ref tagRECT pixelBounds, IEnvelope VisibleBounds, ITrackCancel TrackCancel)
        {
            // Dpi and TrackCancel are ignored: the picture is scaled only to the pixel bounds,
            // while ArcObjects draws at the resolution given.
            var t = new DisplayTransformationClass { VisibleBounds = VisibleBounds ?? Extent, Pixels = new Size(pixelBounds.right - pixelBounds.left, pixelBounds.bottom - pixelBounds.top) };
            var g = ESRI.ArcGIS.Output.ExportBase.Device(hDC);
            g.Clear(Color.White);
            Draw(g, t);
        }

        public int StandaloneTableCount { get { return Tables.Count; } }
        public void AddStandaloneTable(IStandaloneTable table) { Tables.Add(table); }
        public void RemoveAllStandaloneTables() { Tables.Clear(); }
    }
}
