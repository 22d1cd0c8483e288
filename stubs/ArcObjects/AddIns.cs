// Stand-in for the ArcObjects Desktop add-in framework: the base classes the add-in's commands derive
// from. The host reaches them through ICommand and ITool, as the framework does.
using System.Windows.Forms;
using ESRI.ArcGIS.SystemUI;

namespace ESRI.ArcGIS.Desktop.AddIns
{
    public abstract class AddInEntryPoint
    {
        protected abstract bool Initialize(object hook);
        protected abstract void Shutdown();

        /// <summary>How the host hands the add-in its hook.</summary>
        public bool Start(object hook) { return Initialize(hook); }
    }

    [System.AttributeUsage(System.AttributeTargets.Class)]
    public class StartupObjectAttribute : System.Attribute { }

    /// <summary>A toolbar button: OnUpdate runs before Enabled is read, OnClick when it is pressed.</summary>
    public abstract class Button : ICommand
    {
        public bool Enabled { get; protected set; } = true;
        protected virtual void OnClick() { }
        protected virtual void OnUpdate() { }
        bool ICommand.Enabled { get { OnUpdate(); return Enabled; } }
        void ICommand.OnClick() { OnClick(); }
    }

    /// <summary>A map tool: pressing it makes it the current tool (OnActivate); clicks on the map come to OnMouseDown.</summary>
    public abstract class Tool : ICommand, ITool
    {
        public bool Enabled { get; protected set; } = true;
        public Cursor Cursor { get; protected set; }
        protected virtual void OnActivate() { }
        protected virtual void OnUpdate() { }
        protected virtual void OnMouseDown(MouseEventArgs arg) { }
        bool ICommand.Enabled { get { OnUpdate(); return Enabled; } }
        void ICommand.OnClick() { OnActivate(); }
        void ITool.OnMouseDown(int button, int shift, int x, int y) { OnMouseDown(new MouseEventArgs(x, y)); }

        public class MouseEventArgs
        {
            public MouseEventArgs(int x, int y) { X = x; Y = y; }
            public int X { get; private set; }
            public int Y { get; private set; }
        }
    }
}
