// Stand-in for the ArcObjects Geoprocessor library: runs the tools the code calls (AnalysisTools
// Update and Identity) as polygon overlays with NetTopologySuite.
using System.IO;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessor
{
    /// <summary>A tool the geoprocessor runs.</summary>
    public interface IGPProcess
    {
        void Run();
    }

    public class Geoprocessor
    {
        public bool AddOutputsToMap { get; set; }

        public object Execute(IGPProcess process, ITrackCancel TrackCancel)
        {
            process.Run();
            return null;
        }

        /// <summary>Opens a dataset named by path: a folder ending .gdb is a file geodatabase, any other a shapefile folder.</summary>
        public static TableClass Open(string path)
        {
            string name;
            var ws = Workspace(path, out name);
            return (TableClass)ws.OpenFeatureClass(name);
        }

        public static WorkspaceClass Workspace(string path, out string name)
        {
            path = path.Replace('\\', '/');
            string folder = Path.GetDirectoryName(path);
            name = Path.GetFileName(path);
            if (name.EndsWith(".shp", System.StringComparison.OrdinalIgnoreCase)) name = name.Substring(0, name.Length - 4);
            return new WorkspaceClass(folder, folder.EndsWith(".gdb", System.StringComparison.OrdinalIgnoreCase) ? WorkspaceKind.FileGDB : WorkspaceKind.Shapefile);
        }
    }
}
