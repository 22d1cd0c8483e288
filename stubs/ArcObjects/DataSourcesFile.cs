// Stand-in for the ArcObjects DataSourcesFile library: a shapefile workspace is a plain folder of
// datasets, a text-file workspace a folder of comma-separated text files.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesFile
{
    [ComImport, Guid("12AAD94D-218E-403F-8103-7699ADE8C4E8"), CoClass(typeof(ShapefileWorkspaceFactoryClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ShapefileWorkspaceFactory : IWorkspaceFactory { }

    public class ShapefileWorkspaceFactoryClass : WorkspaceFactoryBase, ShapefileWorkspaceFactory
    {
        protected override WorkspaceKind Kind { get { return WorkspaceKind.Shapefile; } }
    }

    /// <summary>Created by its ProgID, as CreateObject("esriDataSourcesFile.TextFileWorkspaceFactory").</summary>
    [ProgId("esriDataSourcesFile.TextFileWorkspaceFactory")]
    public class TextFileWorkspaceFactory : WorkspaceFactoryBase
    {
        protected override WorkspaceKind Kind { get { return WorkspaceKind.TextFile; } }
    }
}
