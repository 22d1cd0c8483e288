// Stand-in for the ArcObjects Display library: only the types and members this project's code calls.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Display
{
    [ComImport, Guid("3FB2636A-966F-4791-A014-27BD6730F273")] public interface ISymbol { }
    [ComImport, Guid("6CD7BF84-6C8D-4E87-97EB-E2590EA094D7")] public interface IDisplay { }
    [ComImport, Guid("8D150DC0-1AEF-4923-B7A7-24CE601C428C")] public interface IEnumConnectionPoints { }
    [ComImport, Guid("7EA02EA3-C411-48C9-86E9-60D7260E116C")] public interface IConnectionPoint { }

    [ComImport, Guid("16A12A49-E507-4411-9B28-BE1AD6E67FF7")]
    public interface IConnectionPointContainer
    {
        void EnumConnectionPoints(out IEnumConnectionPoints ppEnum);
        void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP);
    }
}
