// Stand-in for the ArcObjects Framework library: only the types and members this project's code calls.
// The application object the host builds: its document, status bar, extensions and current tool.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.ArcMapUI;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.esriSystem;

namespace ESRI.ArcGIS.Framework
{
    public enum esriDockFlags { esriDockShow = 0, esriDockLeft = 1, esriDockRight = 2, esriDockTop = 4, esriDockBottom = 8, esriDockFloat = 32 }

    [ComImport, Guid("142C4DAA-674D-4A18-8EE1-3C7489685DDF")] public interface IDocument { }
    [ComImport, Guid("DC39F836-6DC8-48A1-912B-E3BDBDC4194C")] public interface IDockableWindowManager { }

    [ComImport, Guid("7D5A6B07-4C34-4043-9488-EF0B8FA177A1")]
    public interface IApplication
    {
        IDocument Document { get; }
        IStatusBar StatusBar { get; }
        object CurrentTool { get; set; }
        IExtension FindExtensionByCLSID(UID extensionCLSID);
    }

    /// <summary>The running application: the host sets its document, extensions and current tool.</summary>
    public class ApplicationClass : IApplication, IMxApplication
    {
        public readonly Dictionary<string, IExtension> Extensions = new Dictionary<string, IExtension>(StringComparer.OrdinalIgnoreCase);
        public readonly StatusBarClass Status = new StatusBarClass();
        public MxDocumentClass MxDocument;
        public event Action CurrentToolChanged;
        object currentTool;

        public IDocument Document { get { return MxDocument; } }
        public IStatusBar StatusBar { get { return Status; } }
        public IAppDisplay Display { get { return MxDocument.Map.Display; } }
        /// <summary>
        /// Each assignment, even of the same tool, raises CurrentToolChanged, an event the
        /// library's application lacks.
        /// </summary>
        public object CurrentTool { get { return currentTool; } set { currentTool = value; CurrentToolChanged?.Invoke(); } }

        /// <summary>The extension registered under the UID's value (a ProgID), or Nothing.</summary>
        public IExtension FindExtensionByCLSID(UID extensionCLSID)
        {
            IExtension found;
            // Finds only the exact key the host registered, ignoring case, else null; the
            // library's application also resolves a ProgID or GUID string of the same extension.
            return Extensions.TryGetValue(Convert.ToString(extensionCLSID.Value), out found) ? found : null;
        }
    }

    [ComImport, Guid("711D050E-1A04-40C0-BE9C-6D01E63A439F")]
    public interface IMouseCursor
    {
        void SetCursor(object cursorID);
    }

    [ComImport, Guid("C19465D6-BE47-40D3-AFF1-F6C35034E043"), CoClass(typeof(MouseCursorClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface MouseCursor : IMouseCursor { }

    /// <summary>Sets the pointer until the next message is handled; 2 is the hourglass.</summary>
    public class MouseCursorClass : MouseCursor
    {
        /// <summary>
        /// Any id but 2 shows the arrow; the library shows the system cursor each id names.
        /// </summary>
        public void SetCursor(object cursorID) { Cursor.Current = Convert.ToInt32(cursorID) == 2 ? Cursors.WaitCursor : Cursors.Default; }
    }

    [ComImport, Guid("115E58F3-60DC-44B7-87F4-193257B27A05")]
    public interface IDockableWindowDef
    {
        void OnCreate(object hook);
        int ChildHWND { get; }
        string Name { get; }
        string Caption { get; }
        void OnDestroy();
        object UserData { get; }
    }

    [ComImport, Guid("606EA1F7-A9D8-4204-B768-935AAEA7939B")]
    public interface IDockableWindowImageDef
    {
        int Bitmap { get; }
    }

    [ComImport, Guid("36128E21-C067-4146-9063-63C0C36FDEC2")]
    public interface IDockableWindowInitialPlacement
    {
        int Height { get; }
        int Width { get; }
        esriDockFlags DockPosition { get; }
        UID Neighbor { get; }
    }

    [ComImport, Guid("639D684C-74A3-4FA8-9ECE-D8BA213F68BA")]
    public interface IAcceleratorHook
    {
        bool CheckAccelerator(int vkey);
    }
}
