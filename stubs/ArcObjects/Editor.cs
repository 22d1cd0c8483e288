// Stand-in for the ArcObjects Editor library: only the types and members this project's code calls.
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Editor
{
    /// <summary>
    /// Only Parent is declared here; the ArcObjects IEditor also has Map, EditState, StartEditing
    /// and StopEditing, among others.
    /// </summary>
    [ComImport, Guid("7BD25013-E6FF-4350-BAAD-914621A92A6E")]
    public interface IEditor
    {
        ESRI.ArcGIS.Framework.IApplication Parent { get; }
    }
    [ComImport, Guid("0F6B21DC-CD6A-4B57-ACDF-101A2B6D7726")] public interface IEditTemplate { }
    [ComImport, Guid("133A0A25-5B2D-49F8-BF5A-B6D31D2D7BF0")] public interface IEnumFieldMap { }

    [ComImport, Guid("443AD774-C648-47F8-AE2B-7BA52768609C")]
    public interface IEditTask
    {
        string Name { get; }
        void Activate(IEditor Editor, IEditTask oldTask);
        void Deactivate();
        void OnFinishSketch();
        void OnDeleteSketch();
    }

    [ComImport, Guid("49FF0474-75AF-4189-931A-3F2131E51FE6")]
    public interface IFieldMap
    {
        void set_SourceClass(IObjectClass ppSourceTable);
        IObjectClass get_SourceClass();
        void set_TargetClass(IObjectClass ppTargetTable);
        IObjectClass get_TargetClass();
        void SetFieldMap(IField pSourceField, IField pTargetField);
        void DeleteFieldMap(bool sourceLayer, IField pField);
        IEnumFieldMap get_FieldMap();
        IField GetSourceField(IField pTargetField);
        IField GetTargetField(IField pSourceField);
        bool get_IsEmpty();
    }
}
