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
}
