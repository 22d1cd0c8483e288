// Stand-in for the ArcObjects SystemUI library: only the types and members this project's code calls.
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.SystemUI
{
    [ComImport, Guid("38A8D913-CFF3-41E1-ACA2-108539554A4F")]
    public interface IOperation
    {
        string MenuString { get; }
        bool CanUndo { get; }
        bool CanRedo { get; }
        void Do();
        void Undo();
        void Redo();
    }

    [ComImport, Guid("B099478C-669E-441F-A9C8-6563F40889E3")] public interface ICompletionNotify { }

    /// <summary>
    /// ArcObjects ICommand also declares Caption, Checked and OnCreate; this stub keeps only
    /// Enabled and OnClick.
    /// </summary>
    [ComImport, Guid("69FCA1C4-DAC0-47E9-8C7D-1D9979F2F979")]
    public interface ICommand
    {
        bool Enabled { get; }
        void OnClick();
    }

    [ComImport, Guid("CC50243C-8390-458C-9C7A-F537C97DEB8A")]
    public interface ITool
    {
        void OnMouseDown(int button, int shift, int x, int y);
    }
}
