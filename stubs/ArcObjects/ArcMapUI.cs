// Stand-in for the ArcObjects ArcMapUI library: only the types and members this project's code calls.
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.ArcMapUI
{
    [ComImport, Guid("3F2D12F3-F4EA-450F-82FA-111A9CD41EBD")] public interface IMxApplication { }
}
