// Stand-in for the ArcObjects Geometry library: only the types and members this project's code calls.
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriGeometryType { esriGeometryNull = 0, esriGeometryPoint = 1, esriGeometryPolyline = 3, esriGeometryPolygon = 4 }
    public enum esriGeometryHitPartType { esriGeometryPartNone = 0 }
    public enum esriTransformDirection { esriTransformForward = 0, esriTransformReverse = 1 }

    [ComImport, Guid("48657675-D447-48AA-A88C-11545EBA5ECB")] public interface IGeometry { }
    [ComImport, Guid("E17CFC08-1404-430B-8EC1-A66F1DBC37CC")] public interface IPoint : IGeometry { }
    [ComImport, Guid("DD24617D-FAA5-4F0E-8F7E-1DF8FF2B0ABE")] public interface IEnvelope : IGeometry { }
    [ComImport, Guid("CF6B77C8-7B07-4C52-8C84-98AA62059F14")] public interface IEnumGeometry { }
    [ComImport, Guid("E7FC5620-912D-42AF-818E-EA9DD0D8AEB8")] public interface ISpatialReference { }

    [ComImport, Guid("A80F3537-43E9-4767-8406-D785113BD345")]
    public interface ITransformation
    {
        void TransformMeasuresFF(esriTransformDirection Direction, int cMeasures, ref double inMeasures, ref double outMeasures);
        void TransformMeasuresFI(esriTransformDirection Direction, int cMeasures, ref double inMeasures, ref int outMeasures);
        void TransformMeasuresIF(esriTransformDirection Direction, int cMeasures, ref int inMeasures, ref double outMeasures);
        void TransformMeasuresII(esriTransformDirection Direction, int cMeasures, ref int inMeasures, ref int outMeasures);
        void TransformPointsFF(esriTransformDirection Direction, int cPoints, ref double inPoints, ref double outPoints);
        void TransformPointsFI(esriTransformDirection Direction, int cPoints, ref double inPoints, ref int outPoints);
        void TransformPointsIF(esriTransformDirection Direction, int cPoints, ref int inPoints, ref double outPoints);
        void TransformPointsII(esriTransformDirection Direction, int cPoints, ref int inPoints, ref int outPoints);
    }

    [ComImport, Guid("4FCF56E0-3F03-48DF-BC82-99603C40298F")]
    public interface ITransformationGEN
    {
        void TransformMeasuresFF(esriTransformDirection Direction, ref double[] inMeasures, ref double[] outMeasures);
        void TransformMeasuresFI(esriTransformDirection Direction, ref double[] inMeasures, ref int[] outMeasures);
        void TransformMeasuresIF(esriTransformDirection Direction, ref int[] inMeasures, ref double[] outMeasures);
        void TransformMeasuresII(esriTransformDirection Direction, ref int[] inMeasures, ref int[] outMeasures);
        void TransformPointsFF(esriTransformDirection Direction, ref double[] inPoints, ref double[] outPoints);
        void TransformPointsFI(esriTransformDirection Direction, ref double[] inPoints, ref int[] outPoints);
        void TransformPointsIF(esriTransformDirection Direction, ref int[] inPoints, ref double[] outPoints);
        void TransformPointsII(esriTransformDirection Direction, ref int[] inPoints, ref int[] outPoints);
    }
}
