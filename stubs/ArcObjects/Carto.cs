// Stand-in for the ArcObjects Carto library: only the types and members this project's code calls.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Carto
{
    [ComImport, Guid("ACF257B3-45AD-473B-82E9-D3341315D355")] public interface IElement { }
    [ComImport, Guid("3C208899-F47F-4C68-84B8-CFE5E5FD92AA")] public interface IEnumElement { }
    [ComImport, Guid("5D72A593-1109-45D6-82D9-A36C8C22DB09")] public interface ILayer { }
    [ComImport, Guid("55C2FA81-D6B7-4736-B346-DB70D50A383B")] public interface IFeatureLayer : ILayer { }
    [ComImport, Guid("C1934FB0-2308-45EE-93E2-8C65A27E5E87")] public interface IEnumLayer { }
    [ComImport, Guid("B0F646BF-1D8C-4BDE-87BA-74ADF422AE60")] public interface IFeatureIDSet { }

    [ComImport, Guid("1A990AE5-B768-4896-8CC8-D7B8C14A59AD")]
    public interface ILayerFactory
    {
        string get_PublicName();
        string get_LayerCategory();
        IEnumLayer LoadLayers();
        bool get_CanCreate(object inputObject);
        IEnumLayer Create(object inputObject);
    }

    [ComImport, Guid("CF7C528E-3EA5-46CB-B8B9-A51FB1A9DB52")]
    public interface IFeatureRenderer
    {
        bool CanRender(IFeatureClass featClass, IDisplay Display);
        void PrepareFilter(IFeatureClass fc, IQueryFilter queryFilter);
        void Draw(IFeatureCursor Cursor, esriDrawPhase DrawPhase, IDisplay Display, ITrackCancel TrackCancel);
        ISymbol get_SymbolByFeature(IFeature Feature);
        bool get_RenderPhase(esriDrawPhase DrawPhase);
        IFeatureIDSet ExclusionSet { set; }
    }
}
