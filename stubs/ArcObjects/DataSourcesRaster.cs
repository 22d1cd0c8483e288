// Stand-in for the ArcObjects DataSourcesRaster library: a raster workspace is a folder of pictures;
// a picture's extent comes from its world file when there is one.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.DataSourcesRaster
{
    [ComImport, Guid("586655BB-6BCB-4FB4-880B-28F1E87792D8")]
    public interface IRasterWorkspace
    {
        IRasterDataset OpenRasterDataset(string Name);
    }

    [ComImport, Guid("F373C58E-4CEA-498F-BEB2-F2EFE2BF3817")]
    public interface IRasterWorkspace2
    {
        IRasterDataset OpenRasterDataset(string Name);
    }

    /// <summary>The raster calls of clsOverlay's unused rasterising code are late-bound.</summary>
    [ComImport, Guid("6E1A28EB-737A-4B6F-96A9-F8DEF9281D70"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IRasterDataset { }
    [ComImport, Guid("799266DA-CB9D-4055-8E14-3A7262CE4B70"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IRaster { }
    [ComImport, Guid("E837D3F9-7156-4737-9750-635EDDF55EC1"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IRasterProps { }
    [ComImport, Guid("5FD79F55-5CA0-44D4-A4FA-FC4492C0A9C4"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IRasterBand { }
    [ComImport, Guid("462E90D8-43A9-4D5B-9A05-E21FA90C99A3"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IRasterBandCollection { }
    [ComImport, Guid("64B92A30-BF9E-4C54-A64E-9053A99A389B"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IRawPixels { }
    [ComImport, Guid("54818517-E5DB-462D-B7C8-492314F5776D"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IPixelBlock3 { }

    public class RasterDatasetClass : IRasterDataset
    {
        public string FilePath;

        /// <summary>From the world file beside the picture (.tfw for .tif, .pgw for .png, ...), or Nothing.</summary>
        public IEnvelope Extent
        {
            get
            {
                string world = LocalPath.WorldFileOf(FilePath);
                if (!File.Exists(world)) return null;
                // Only the pixel sizes and the centre of the upper-left pixel are read from the
                // world file. Its two rotation lines are ignored, so a rotated picture gets an
                // unrotated box, whereas ArcGIS honours rotation. With 0.5, 0, 0, -0.5, 100, 200
                // and a 10-pixel-wide image, XMin is 99.75 and XMax 104.75.
                var v = File.ReadAllLines(world).Take(6).Select(l => double.Parse(l, CultureInfo.InvariantCulture)).ToArray();
                using (var image = System.Drawing.Image.FromFile(FilePath))
                    return new EnvelopeClass { XMin = v[4] - v[0] / 2, YMax = v[5] - v[3] / 2, XMax = v[4] - v[0] / 2 + v[0] * image.Width, YMin = v[5] - v[3] / 2 + v[3] * image.Height };
            }
        }
    }

    public class RasterWorkspaceClass : WorkspaceClass, IRasterWorkspace, IRasterWorkspace2
    {
        public RasterWorkspaceClass(string path) : base(path, WorkspaceKind.Raster) { }
        public IRasterDataset OpenRasterDataset(string Name)
        {
            string file = LocalPath.Of(Path.Combine(PathName, Name));
            if (!File.Exists(file)) throw new COMException("No raster " + file);
            return new RasterDatasetClass { FilePath = file };
        }
    }

    [ComImport, Guid("3D5A9783-4772-4DA6-9F57-7127E8AB76ED"), CoClass(typeof(RasterWorkspaceFactoryClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface RasterWorkspaceFactory : IWorkspaceFactory { }

    public class RasterWorkspaceFactoryClass : WorkspaceFactoryBase, RasterWorkspaceFactory
    {
        protected override WorkspaceKind Kind { get { return WorkspaceKind.Raster; } }
        public override IWorkspace OpenFromFile(string fileName, int hWnd) { return new RasterWorkspaceClass(fileName); }
    }
}
