// Stand-in for the ArcObjects esriSystem library: only the types and members this project's code calls.
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    public struct WKSPoint { public double X; public double Y; }
    public struct WKSPointZ { public double X; public double Y; public double Z; }
    public struct _ULARGE_INTEGER { public ulong QuadPart; }
    public struct tagRECT { public int left; public int top; public int right; public int bottom; }

    public enum esriDrawPhase { esriDPGeography = 1, esriDPAnnotation = 2, esriDPSelection = 4 }
    public enum esriArcGISVersion { esriArcGISVersionCurrent = -1 }

    [ComImport, Guid("7631CBD1-EBE3-426D-AD84-45D164556E79")] public interface ITrackCancel { }
    [ComImport, Guid("5ED78203-C51A-43B4-A86C-5BD7E978420B")] public interface IName { }
    [ComImport, Guid("E5138980-D8DD-451A-A1AC-12E5DE2A0266")] public interface IEnumName { }
    [ComImport, Guid("3ABB97BA-204B-4810-8A53-106242A4446C")] public interface IStream { }

    [ComImport, Guid("E7B86AE6-BFED-4259-AD83-6699AAF16D93")]
    public interface IUID
    {
        object Value { get; set; }
    }

    [ComImport, Guid("9F139A6D-7BFD-4EE6-90E2-D0CA87A06ACA"), CoClass(typeof(UIDClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public interface UID : IUID { }

    public class UIDClass : UID
    {
        public object Value { get; set; }
    }

    [ComImport, Guid("275EB754-9688-466B-A4D2-60F1260A35D3")]
    public interface IPropertySet
    {
        void SetProperty(string Name, object Value);
        object GetProperty(string Name);
    }

    [ComImport, Guid("4DFA14F4-E025-4B35-BDA2-31D2DC1E606C"), CoClass(typeof(PropertySetClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)]
    public interface PropertySet : IPropertySet { }

    public class PropertySetClass : PropertySet
    {
        readonly Dictionary<string, object> values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public void SetProperty(string Name, object Value) { values[Name] = Value; }
        public object GetProperty(string Name) { object v; return values.TryGetValue(Name, out v) ? v : null; }
    }

    [ComImport, Guid("71783EC1-EDD7-4086-A8BA-DD2197C20808")]
    public interface IArray
    {
        int Count { get; }
        [IndexerName("Element")] object this[int index] { get; }
        void Add(object unk);
        void RemoveAll();
    }

    public class ArrayClass : IArray
    {
        readonly List<object> items = new List<object>();
        public int Count { get { return items.Count; } }
        [IndexerName("Element")] public object this[int index] { get { return items[index]; } }
        public void Add(object unk) { items.Add(unk); }
        public void RemoveAll() { items.Clear(); }
    }

    /// <summary>An unordered set of objects; Next walks it once after Reset.</summary>
    [ComImport, Guid("C7458D43-7557-47DA-9D55-929023A3DD44")]
    public interface ISet
    {
        int Count { get; }
        void Add(object unk);
        object Next();
        void Reset();
    }

    public class SetClass : ISet
    {
        readonly List<object> items = new List<object>();
        int position;
        public int Count { get { return items.Count; } }
        public void Add(object unk) { items.Add(unk); }
        public object Next() { return position < items.Count ? items[position++] : null; }
        public void Reset() { position = 0; }
    }

    /// <summary>A progress bar that moves in steps between MinRange and MaxRange.</summary>
    [ComImport, Guid("41BB75C7-E112-4FD5-BAC9-3A99699297CA")]
    public interface IStepProgressor
    {
        int MinRange { get; set; }
        int MaxRange { get; set; }
        int StepValue { get; set; }
        int Position { get; set; }
        string Message { get; set; }
        void Step();
        void Show();
        void Hide();
    }

    [ComImport, Guid("69B96D1E-1CE0-44AD-ABE2-6215FB3F8BB2")]
    public interface IStatusBar
    {
        [IndexerName("Message")] string this[int pane] { get; set; }
        IStepProgressor ProgressBar { get; }
    }

    /// <summary>Keeps the status message and the progress bar; the host shows them.</summary>
    public class StatusBarClass : IStatusBar, IStepProgressor
    {
        string message = "";
        int position;
        public event Action Changed;
        public bool ProgressVisible { get; private set; }

        /// <summary>
        /// This stub ignores the pane index, so all panes share one message; ArcObjects keeps
        /// separate text for each pane.
        /// </summary>
        [IndexerName("Message")] public string this[int pane] { get { return message; } set { message = value ?? ""; Changed?.Invoke(); } }
        public IStepProgressor ProgressBar { get { return this; } }
        public int MinRange { get; set; }
        public int MaxRange { get; set; } = 100;
        public int StepValue { get; set; } = 1;
        public int Position { get { return position; } set { position = value; Changed?.Invoke(); } }
        string IStepProgressor.Message { get { return message; } set { this[0] = value; } }
        public void Step() { Position = Math.Min(MaxRange, position + StepValue); }
        public void Show() { ProgressVisible = true; Changed?.Invoke(); }
        public void Hide() { ProgressVisible = false; Changed?.Invoke(); }
    }

    [ComImport, Guid("BB9EF521-CE30-4798-A77C-F801019976EB")]
    public interface IExtension
    {
        string get_Name();
        void Startup(ref object initializationData);
        void Shutdown();
    }

    [ComImport, Guid("B4689758-B914-44AC-B49E-F30BEA57FAC2")]
    public interface ISupportErrorInfo
    {
        void InterfaceSupportsErrorInfo(ref Guid riid);
    }

    [ComImport, Guid("E3B05D35-6DD6-42F1-8C10-7628BEF62280")]
    public interface IPersist
    {
        void GetClassID(out Guid pClassID);
    }

    [ComImport, Guid("AEE85F72-9BA6-42E2-BFD1-44E732CFED4C")]
    public interface IPersistStream : IPersist
    {
        new void GetClassID(out Guid pClassID);
        void IsDirty();
        void Load(IStream pstm);
        void Save(IStream pstm, int fClearDirty);
        void GetSizeMax(out _ULARGE_INTEGER pcbSize);
    }

    [ComImport, Guid("C744C81D-4F1F-45A5-9EA3-C6330EEEC682")]
    public interface IClone
    {
        IClone Clone();
        void Assign(IClone src);
        bool IsEqual(IClone other);
        bool IsIdentical(IClone other);
    }

    [ComImport, Guid("7D8506AA-EEC6-465E-B384-E617BF1941F1")]
    public interface IDocumentVersionSupportGEN
    {
        bool IsSupportedAtVersion(esriArcGISVersion docVersion);
        object ConvertToSupportedObject(esriArcGISVersion docVersion);
    }
}

namespace ESRI.ArcGIS
{
    /// <summary>
    /// The code joins paths with a backslash. Mono maps them for its own file calls (MONO_IOMAP), but
    /// System.Drawing opens and saves pictures natively, so their paths are turned here.
    /// </summary>
    internal static class LocalPath
    {
        public static string Of(string path) { return System.IO.Path.DirectorySeparatorChar == '/' ? path.Replace('\\', '/') : path; }

        /// <summary>A picture's world file: .tfw for .tif, .pgw for .png, ...</summary>
        public static string WorldFileOf(string picture)
        {
            string ext = System.IO.Path.GetExtension(picture);
            return System.IO.Path.ChangeExtension(picture, ext.Length < 3 ? ".wld" : ext.Substring(0, 2) + ext[ext.Length - 1] + "w");
        }
    }
}
