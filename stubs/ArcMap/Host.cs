// Stand-in for the desktop GIS host program: it opens a plain map file, builds the application, its
// document, focus map, layers and geometric network, loads the add-in named by its manifest and runs
// its commands. Only what the add-in needs from its host is done here.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Linq;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.Desktop.AddIns;
using ESRI.ArcGIS.Framework;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.SystemUI;

namespace ArcMapHost
{
    public class Command
    {
        public string Id, Caption;
        public bool IsTool;
        public ICommand Instance;
    }

    public class Host
    {
        public readonly ApplicationClass Application = new ApplicationClass();
        public readonly MxDocumentClass Document = new MxDocumentClass();
        public readonly List<Command> Commands = new List<Command>();
        /// <summary>The whole extent of the map file's layers.</summary>
        public IEnvelope FullExtent { get; private set; }
        public NetworkAnalysisExtension NetworkAnalysis { get; private set; }
        public MapClass Map { get { return Document.Map; } }

        /// <summary>
        /// Opens the map file: `layer TAB name TAB dataset` lines, top of the table of contents first,
        /// and `network TAB name TAB edge layers TAB junction layers`. A dataset path is relative to the
        /// map file; its folder is a file geodatabase when named *.gdb, else a shapefile folder. The map
        /// file's folder becomes the current directory, as the host does for its document.
        /// </summary>
        public static Host Open(string mapFile)
        {
            var host = new Host();
            string folder = Path.GetDirectoryName(Path.GetFullPath(mapFile));
            Directory.SetCurrentDirectory(folder);
            host.Application.MxDocument = host.Document;
            host.NetworkAnalysis = new NetworkAnalysisExtension(host.Map);
            host.Application.Extensions["esriEditorExt.UtilityNetworkAnalysisExt"] = host.NetworkAnalysis;
            foreach (var line in File.ReadAllLines(mapFile).Where(l => l.Trim().Length > 0 && !l.StartsWith("#")))
            {
                var cells = line.Split('\t');
                if (cells[0] == "layer")
                {
                    string dataset = Path.Combine(folder, cells[2]), dir = Path.GetDirectoryName(dataset);
                    var ws = new WorkspaceClass(dir, dir.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) ? WorkspaceKind.FileGDB : WorkspaceKind.Shapefile);
                    host.Map.LayerList.Add(new FeatureLayerClass { Name = cells[1], FeatureClass = ws.OpenFeatureClass(Path.GetFileName(dataset)) });
                }
                else if (cells[0] == "network")
                {
                    Func<string, IEnumerable<FeatureLayerClass>> named = names => names.Split(',').Select(n => host.Map.LayerList.OfType<FeatureLayerClass>().First(l => l.Name == n.Trim()));
                    var edges = named(cells[2]).ToList();
                    var junctions = named(cells[3]).ToList();
                    host.NetworkAnalysis.AddNetwork(new GeometricNetworkClass(cells[1], edges.Select(l => (TableClass)l.FeatureClass), junctions.Select(l => (TableClass)l.FeatureClass)));
                    foreach (var l in edges.Concat(junctions)) host.NetworkAnalysis.AddLayer(l);
                }
            }
            var extent = host.Map.LayerList.OfType<FeatureLayerClass>().Select(l => l.Extent).Aggregate((a, b) => new EnvelopeClass { XMin = Math.Min(a.XMin, b.XMin), YMin = Math.Min(a.YMin, b.YMin), XMax = Math.Max(a.XMax, b.XMax), YMax = Math.Max(a.YMax, b.YMax) });
            extent.Expand(1.05, 1.05, true);
            host.FullExtent = extent;
            host.Map.Display.Transformation.VisibleBounds = extent;
            host.LoadAddIn(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config.esriaddinx"));
            return host;
        }

        /// <summary>Reads the add-in manifest, starts the add-in with the application as its hook and makes its commands.</summary>
        void LoadAddIn(string manifest)
        {
            var addIn = XDocument.Load(manifest).Descendants("AddIn").First();
            var assembly = Assembly.LoadFrom(Path.Combine(Path.GetDirectoryName(manifest), (string)addIn.Attribute("library")));
            var startup = assembly.GetTypes().First(t => t.IsDefined(typeof(StartupObjectAttribute), false));
            ((AddInEntryPoint)Activator.CreateInstance(startup)).Start(Application);
            foreach (var c in addIn.Descendants("Commands").Elements())
            {
                var type = assembly.GetType((string)addIn.Attribute("namespace") + "." + (string)c.Attribute("class"), true);
                Commands.Add(new Command { Id = (string)c.Attribute("id"), Caption = (string)c.Attribute("caption"), IsTool = c.Name == "Tool", Instance = (ICommand)Activator.CreateInstance(type) });
            }
        }

        /// <summary>A button runs; a tool becomes the current tool and is activated.</summary>
        public void Press(string id)
        {
            var command = Commands.First(c => c.Id == id);
            if (command.IsTool) Application.CurrentTool = command.Instance;
            command.Instance.OnClick();
        }

        /// <summary>A click on the map panel goes to the current tool.</summary>
        public void MapClick(int x, int y)
        {
            var tool = Application.CurrentTool as ITool;
            if (tool != null) tool.OnMouseDown(1, 0, x, y);
        }
    }
}
