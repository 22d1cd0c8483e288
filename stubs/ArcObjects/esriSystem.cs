// Stand-in for the ArcObjects esriSystem library: only the types and members this project's code calls.
using System;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.esriSystem
{
    public struct WKSPoint { public double X; public double Y; }
    public struct WKSPointZ { public double X; public double Y; public double Z; }
    public struct _ULARGE_INTEGER { public ulong QuadPart; }

    public enum esriDrawPhase { esriDPGeography = 1, esriDPAnnotation = 2, esriDPSelection = 4 }
    public enum esriArcGISVersion { esriArcGISVersionCurrent = -1 }

    [ComImport, Guid("EEEC27D0-B39B-4793-819E-AFE077742169")] public interface ITrackCancel { }
    [ComImport, Guid("F77C5566-FEDF-454C-87DD-F33B41C1F26F")] public interface IName { }
    [ComImport, Guid("42ED75C7-59B2-4D18-8665-46480F89B78F")] public interface IEnumName { }
    [ComImport, Guid("A4FF73BE-0DD9-4868-BF22-A4CDC1C7BC21")] public interface IPropertySet { }
    [ComImport, Guid("24B8B764-64F3-4748-B924-C86B0B0147FB")] public interface IStream { }

    [ComImport, Guid("C147DE17-1AD3-46CD-B3E7-905C454A37B1")]
    public interface IUID
    {
        object Value { get; set; }
    }

    [ComImport, Guid("C82AC6A5-A1BB-443D-AEAB-8E57E7E19932"), CoClass(typeof(UIDClass))]
    public interface UID : IUID { }

    public class UIDClass : UID
    {
        public object Value { get; set; }
    }

    [ComImport, Guid("3D1E186A-8258-4B8C-B127-C51C39B547CD")]
    public interface IExtension
    {
        string get_Name();
        void Startup(ref object initializationData);
        void Shutdown();
    }

    [ComImport, Guid("24697E62-A1C0-4710-ADC8-CD55CADCB398")]
    public interface ISupportErrorInfo
    {
        void InterfaceSupportsErrorInfo(ref Guid riid);
    }

    [ComImport, Guid("DE93326E-7878-4E5B-9AFD-B03375483ECD")]
    public interface IPersist
    {
        void GetClassID(out Guid pClassID);
    }

    [ComImport, Guid("63BB8E86-3086-492F-A7C2-3A7757013A6D")]
    public interface IPersistStream : IPersist
    {
        new void GetClassID(out Guid pClassID);
        void IsDirty();
        void Load(IStream pstm);
        void Save(IStream pstm, int fClearDirty);
        void GetSizeMax(out _ULARGE_INTEGER pcbSize);
    }

    [ComImport, Guid("696EFB3D-4E56-4FE1-9757-B801C137EEB1")]
    public interface IClone
    {
        IClone Clone();
        void Assign(IClone src);
        bool IsEqual(IClone other);
        bool IsIdentical(IClone other);
    }

    [ComImport, Guid("281818CE-E53D-4083-B665-DC5BD3C8083E")]
    public interface IDocumentVersionSupportGEN
    {
        bool IsSupportedAtVersion(esriArcGISVersion docVersion);
        object ConvertToSupportedObject(esriArcGISVersion docVersion);
    }
}
