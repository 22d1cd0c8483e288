// Stand-in for the ArcObjects NetworkAnalysis library: only the types and members this project's code calls.
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.NetworkAnalysis
{
    public enum esriWeightFilterType { esriWFNone = 0, esriWFRange = 1, esriWFBitwise = 2 }
    public enum esriFlowElements { esriFEJunctions = 0, esriFEEdges = 1, esriFEJunctionsAndEdges = 2 }

    [ComImport, Guid("EFD8A7E1-269B-4DD8-B510-F383CEE848E2")] public interface IEdgeFlagDisplay { }
    [ComImport, Guid("D28598FE-6DCC-481B-A475-760181D7FCD4")] public interface IJunctionFlagDisplay { }
    [ComImport, Guid("A984D69D-8DC1-4CD9-A09C-E622974969F9")] public interface INetElementBarriers { }
    [ComImport, Guid("44B1B404-2F30-4E3C-9D6C-174785A1C89C")] public interface ISelectionSetBarriers { }
}
