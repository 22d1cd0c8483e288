// Stand-in for the ArcObjects GeoAnalyst library: only what clsOverlay's unused rasterising code names.
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.GeoAnalyst
{
    public enum esriRasterEnvSettingEnum { esriRasterEnvMinOf = 1, esriRasterEnvMaxOf = 2, esriRasterEnvValue = 3 }

    /// <summary>Its calls are late-bound, as in the original build; nothing runs them.</summary>
    [ComImport, Guid("2D94A7F7-7088-4664-A647-1AF1C84E8D84"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IConversionOp { }
    [ComImport, Guid("6B18C6FD-DC2B-40A3-8754-FE428CCEAE09"), TypeLibType(TypeLibTypeFlags.FDispatchable)] public interface IRasterAnalysisEnvironment { }

    public class RasterConversionOpClass : IConversionOp, IRasterAnalysisEnvironment { }
}
