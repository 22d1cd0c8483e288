// Stand-in for the ArcObjects Framework library: only the types and members this project's code calls.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Framework
{
    public enum esriDockFlags { esriDockShow = 0, esriDockLeft = 1, esriDockRight = 2, esriDockTop = 4, esriDockBottom = 8, esriDockFloat = 32 }

    [ComImport, Guid("795DD037-5FA1-40F8-A317-F6C359A7EB49")]
    public interface IDockableWindowDef
    {
        void OnCreate(object hook);
        int ChildHWND { get; }
        string Name { get; }
        string Caption { get; }
        void OnDestroy();
        object UserData { get; }
    }

    [ComImport, Guid("5597F593-6486-4672-BE77-D32CD41263F0")]
    public interface IDockableWindowImageDef
    {
        int Bitmap { get; }
    }

    [ComImport, Guid("FA4B8AE3-5D23-40D9-8CAA-CCA3D6D0A525")]
    public interface IDockableWindowInitialPlacement
    {
        int Height { get; }
        int Width { get; }
        esriDockFlags DockPosition { get; }
        UID Neighbor { get; }
    }

    [ComImport, Guid("2A7ACAA3-B8E1-4B55-85B7-76C44394BDBF")]
    public interface IAcceleratorHook
    {
        bool CheckAccelerator(int vkey);
    }
}
