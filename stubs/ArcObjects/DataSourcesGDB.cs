// Stand-in for the ArcObjects DataSourcesGDB library: a file geodatabase is a folder named *.gdb.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.DataSourcesGDB
{
    [ComImport, Guid("3493275D-9E18-4C25-AD2B-90DF55A1A1C9"), CoClass(typeof(FileGDBWorkspaceFactoryClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface FileGDBWorkspaceFactory : IWorkspaceFactory { }

    public class FileGDBWorkspaceFactoryClass : WorkspaceFactoryBase, FileGDBWorkspaceFactory
    {
        protected override WorkspaceKind Kind { get { return WorkspaceKind.FileGDB; } }
    }
}
