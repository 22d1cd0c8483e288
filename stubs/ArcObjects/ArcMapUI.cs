// Stand-in for the ArcObjects ArcMapUI library: only the types and members this project's code calls.
// The map document, its table-of-contents views, and a plain window showing a table.
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.ArcMapUI
{
    /// <summary>
    /// Imitates the ArcMap document and table window. The document holds a single map that serves
    /// as both focus map and active view, offers two contents views, and raises ContentsChanged
    /// from UpdateContents. The table window lists a table's rows in a grid.
    /// </summary>
    public enum esriTableSelectionActions { esriNoAction = 0, esriSelectFeatures = 1, esriZoomToSelection = 2 }

    [ComImport, Guid("57899D3C-349F-499B-9024-1299586D3834")]
    public interface IMxApplication
    {
        IAppDisplay Display { get; }
    }

    [ComImport, Guid("C89364E9-0468-4CFE-953C-49129D3EFA2A")] public interface IDocumentEvents_Event { }

    [ComImport, Guid("5536A11F-269F-409C-84B6-1217B956C7D0")]
    public interface IContentsView
    {
        string Name { get; }
    }

    public class ContentsViewClass : IContentsView
    {
        public string Name { get; set; }
    }

    [ComImport, Guid("092AC8EE-B84E-4E2C-AC9C-D96A4F92834A")]
    public interface IMxDocument
    {
        IMap FocusMap { get; }
        IActiveView ActiveView { get; }
        void UpdateContents();
        IContentsView CurrentContentsView { get; set; }
        int ContentsViewCount { get; }
        [System.Runtime.CompilerServices.IndexerName("ContentsView")] IContentsView this[int index] { get; }
    }

    /// <summary>The document: one focus map, shown by display order or by data source.</summary>
    public class MxDocumentClass : IMxDocument, IDocument, IDocumentEvents_Event
    {
        public readonly MapClass Map = new MapClass();
        readonly ContentsViewClass[] views = { new ContentsViewClass { Name = "Display" }, new ContentsViewClass { Name = "Source" } };
        public event Action ContentsChanged;

        public MxDocumentClass() { CurrentContentsView = views[0]; }

        public IMap FocusMap { get { return Map; } }
        public IActiveView ActiveView { get { return Map; } }
        public void UpdateContents() { ContentsChanged?.Invoke(); }
        public IContentsView CurrentContentsView { get; set; }
        public int ContentsViewCount { get { return views.Length; } }
        [System.Runtime.CompilerServices.IndexerName("ContentsView")] public IContentsView this[int index] { get { return views[index]; } }
    }

    [ComImport, Guid("48C97E37-A9DD-4939-AEF5-B4AD9CBB3C9D")]
    public interface ITableWindow2
    {
        IStandaloneTable StandaloneTable { get; set; }
        IApplication Application { get; set; }
        bool ShowSelected { get; set; }
        esriTableSelectionActions TableSelectionAction { get; set; }
        void Show(bool Show);
    }

    [ComImport, Guid("104A3D46-9D69-4C47-A750-BBB30FDCEA77"), CoClass(typeof(TableWindowClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface TableWindow : ITableWindow2 { }

    /// <summary>Shows the rows of a standalone table in a plain grid window.</summary>
    public class TableWindowClass : TableWindow
    {
        public IStandaloneTable StandaloneTable { get; set; }
        public IApplication Application { get; set; }
        public bool ShowSelected { get; set; }
        public esriTableSelectionActions TableSelectionAction { get; set; }
        public Form Window { get; private set; }

        /// <summary>
        /// ShowSelected and TableSelectionAction are ignored here, so every row is listed, whereas
        /// the ArcMap table window honours both settings.
        /// </summary>
        public void Show(bool Show)
        {
            if (!Show) { if (Window != null) Window.Hide(); return; }
            var table = (RowSource)StandaloneTable.Table;
            var grid = new DataGridView { Dock = DockStyle.Fill, ReadOnly = true, AllowUserToAddRows = false };
            foreach (var f in table.FieldList.List) grid.Columns.Add(f.Name, f.Name);
            foreach (int oid in table.OIDs) grid.Rows.Add(table.Values(oid).Select(v => v is NetTopologySuite.Geometries.Geometry g ? (object)g.GeometryType : v).ToArray());
            Window = new Form { Text = StandaloneTable.Name, Width = 700, Height = 400 };
            Window.Controls.Add(grid);
            Window.Show();
        }
    }
}
