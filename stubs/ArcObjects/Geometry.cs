// Stand-in for the ArcObjects Geometry library: only the types and members this project's code calls,
// computed with NetTopologySuite.
using System;
using System.Runtime.InteropServices;
using NetTopologySuite.Geometries;
using Nts = NetTopologySuite.Geometries;

namespace ESRI.ArcGIS.Geometry
{
    public enum esriGeometryType { esriGeometryNull = 0, esriGeometryPoint = 1, esriGeometryMultipoint = 2, esriGeometryPolyline = 3, esriGeometryPolygon = 4, esriGeometryEnvelope = 5 }
    public enum esriGeometryHitPartType { esriGeometryPartNone = 0 }
    public enum esriTransformDirection { esriTransformForward = 0, esriTransformReverse = 1 }
    public enum esriSegmentType { esriSegmentLine = 1 }

    [ComImport, Guid("F5E202FF-AC78-4FF1-9CE7-FB4F659509F9")] public interface IEnumGeometry { }
    [ComImport, Guid("24F013B4-2593-4020-A2CD-7F3797D43DB9")] public interface ISpatialReference { }

    [ComImport, Guid("EF13B9E4-2C88-4B0B-8ADC-B10C5CA18FDF")]
    public interface IGeometry
    {
        esriGeometryType GeometryType { get; }
        bool IsEmpty { get; }
        IEnvelope Envelope { get; }
        ISpatialReference SpatialReference { get; set; }
    }

    [ComImport, Guid("A5024EC7-7EE3-4233-9463-155582AFE37D")]
    public interface IPoint : IGeometry
    {
        double X { get; set; }
        double Y { get; set; }
        void PutCoords(double X, double Y);
    }

    [ComImport, Guid("342E0837-06BD-4478-AC13-A7B117AC4E0D")]
    public interface IEnvelope : IGeometry
    {
        double XMin { get; set; }
        double YMin { get; set; }
        double XMax { get; set; }
        double YMax { get; set; }
        double Width { get; set; }
        double Height { get; set; }
        void PutCoords(double XMin, double YMin, double XMax, double YMax);
        void QueryCoords(out double XMin, out double YMin, out double XMax, out double YMax);
        void CenterAt(IPoint p);
        void Expand(double dx, double dy, bool asRatio);
    }

    [ComImport, Guid("BA524B88-368B-4B85-A098-DD89E5465542")] public interface IPolyline : IGeometry { }
    [ComImport, Guid("C29E480D-9376-443D-9BCB-39AB93B20158")] public interface IPolygon : IGeometry { }
    [ComImport, Guid("04307C98-A6DB-4BDC-A9EB-3905A658A596")] public interface IMultipoint : IGeometry { }

    [ComImport, Guid("828CB4DF-D77F-4700-B74B-B8A723F6EB74")]
    public interface ITopologicalOperator2
    {
        bool IsKnownSimple { get; set; }
        void Simplify();
    }

    [ComImport, Guid("EBB587F2-4700-4D37-B31F-C543C6FB95F2")]
    public interface IProximityOperator
    {
        double ReturnDistance(IGeometry other);
    }

    [ComImport, Guid("A3FB27AE-18CE-4CC9-9EE0-A4E1030DBD91")]
    public interface IArea
    {
        double Area { get; }
    }

    [ComImport, Guid("6EB60FC1-B5E3-453D-A48B-3AA2943217A1")]
    public interface IPnt
    {
        double X { get; set; }
        double Y { get; set; }
        void SetCoords(double X, double Y);
    }

    [ComImport, Guid("84A0CA5B-7DE1-4477-8520-FE8E9F38459D"), CoClass(typeof(DblPntClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface DblPnt : IPnt { }
    public class DblPntClass : DblPnt
    {
        public double X { get; set; }
        public double Y { get; set; }
        public void SetCoords(double X, double Y) { this.X = X; this.Y = Y; }
    }

    [ComImport, Guid("4B2D1569-51D8-4A4B-B297-E24FAB1CD034"), CoClass(typeof(PointClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface Point : IPoint { }
    [ComImport, Guid("1A3AB326-A5B7-4C4B-9F03-606015D4E9C7"), CoClass(typeof(EnvelopeClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface Envelope : IEnvelope { }
    [ComImport, Guid("CE579F69-564E-44AC-8993-CFD1B5809CB6"), CoClass(typeof(PolylineClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface Polyline : IPolyline { }
    [ComImport, Guid("AEC85132-DE93-420D-AEBE-AF393DFCD82D"), CoClass(typeof(PolygonClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface Polygon : IPolygon { }
    [ComImport, Guid("DA132FDC-F962-42B1-8BBE-D661FC72BF0B"), CoClass(typeof(MultipointClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface Multipoint : IMultipoint { }

    /// <summary>
    /// The common base of the stand-in's geometries: each can give itself as a NetTopologySuite
    /// geometry, which does the spatial work.
    /// </summary>
    public abstract class GeometryBase : IGeometry, ITopologicalOperator2, IProximityOperator, IArea
    {
        public static readonly GeometryFactory Factory = new GeometryFactory();

        public abstract Nts.Geometry ToNts();
        public abstract esriGeometryType GeometryType { get; }
        public virtual bool IsEmpty { get { return ToNts().IsEmpty; } }
        public ISpatialReference SpatialReference { get; set; }
        public bool IsKnownSimple { get; set; }

        public IEnvelope Envelope
        {
            get
            {
                var e = ToNts().EnvelopeInternal;
                var env = new EnvelopeClass();
                // An empty shape leaves the envelope's bounds at 0, which EnvelopeClass reports as
                // a non-empty point at the origin; in the library the envelope of an empty
                // geometry is itself empty.
                if (!e.IsNull) env.PutCoords(e.MinX, e.MinY, e.MaxX, e.MaxY);
                return env;
            }
        }

        public double Area { get { return ToNts().Area; } }

        /// <summary>
        /// Does nothing for points, envelopes, polylines and multipoints, since only PolygonClass
        /// overrides it; the library's Simplify also cleans polylines and multipoints, for example
        /// by dropping repeated points and zero-length segments.
        /// </summary>
        public virtual void Simplify() { }

        public double ReturnDistance(IGeometry other) { return ToNts().Distance(ToNts(other)); }

        public static Nts.Geometry ToNts(IGeometry g) { return ((GeometryBase)g).ToNts(); }

        /// <summary>Wraps a NetTopologySuite geometry in the stand-in class of its kind.</summary>
        public static IGeometry FromNts(Nts.Geometry g)
        {
            if (g is Nts.Point p) return new PointClass { X = p.X, Y = p.Y };
            if (g is Nts.MultiPoint) return new MultipointClass { Shape = g };
            if (g is ILineal) return new PolylineClass { Shape = g };
            if (g is IPolygonal) return new PolygonClass { Shape = g };
            if (g is GeometryCollection gc) return new PolygonClass { Shape = gc.Union() is IPolygonal u ? (Nts.Geometry)u : Factory.CreatePolygon() };
            throw new ArgumentException("Unsupported geometry " + g.GeometryType);
        }
    }

    public class PointClass : GeometryBase, Point
    {
        bool empty = true;
        double x, y;
        public double X { get { return x; } set { x = value; empty = false; } }
        public double Y { get { return y; } set { y = value; empty = false; } }
        public void PutCoords(double X, double Y) { this.X = X; this.Y = Y; }
        public override bool IsEmpty { get { return empty; } }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPoint; } }
        public override Nts.Geometry ToNts() { return empty ? Factory.CreatePoint() : Factory.CreatePoint(new Coordinate(x, y)); }
    }

    public class EnvelopeClass : GeometryBase, Envelope
    {
        /// <summary>
        /// A new EnvelopeClass has every bound at 0, and ToNts turns a box of zero width or height
        /// into a point or line, so IsEmpty is false from the start; the library's new envelope is
        /// empty until coordinates are put.
        /// </summary>
        public double XMin { get; set; }
        public double YMin { get; set; }
        public double XMax { get; set; }
        public double YMax { get; set; }
        public double Width { get { return XMax - XMin; } set { double c = (XMin + XMax) / 2; XMin = c - value / 2; XMax = c + value / 2; } }
        public double Height { get { return YMax - YMin; } set { double c = (YMin + YMax) / 2; YMin = c - value / 2; YMax = c + value / 2; } }
        public void PutCoords(double XMin, double YMin, double XMax, double YMax)
        {
            this.XMin = Math.Min(XMin, XMax); this.XMax = Math.Max(XMin, XMax);
            this.YMin = Math.Min(YMin, YMax); this.YMax = Math.Max(YMin, YMax);
        }
        public void QueryCoords(out double XMin, out double YMin, out double XMax, out double YMax) { XMin = this.XMin; YMin = this.YMin; XMax = this.XMax; YMax = this.YMax; }
        public void CenterAt(IPoint p)
        {
            double w = Width, h = Height;
            PutCoords(p.X - w / 2, p.Y - h / 2, p.X + w / 2, p.Y + h / 2);
        }
        /// <summary>Scales about the centre when asRatio, else grows each side by dx and dy.</summary>
        public void Expand(double dx, double dy, bool asRatio)
        {
            double cx = (XMin + XMax) / 2, cy = (YMin + YMax) / 2;
            double w = asRatio ? Width * dx : Width + 2 * dx, h = asRatio ? Height * dy : Height + 2 * dy;
            PutCoords(cx - w / 2, cy - h / 2, cx + w / 2, cy + h / 2);
        }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryEnvelope; } }
        public override Nts.Geometry ToNts() { return Factory.ToGeometry(new Nts.Envelope(XMin, XMax, YMin, YMax)); }
    }

    /// <summary>A geometry held as a NetTopologySuite shape: polylines, polygons, multipoints.</summary>
    public abstract class ShapeGeometry : GeometryBase
    {
        public Nts.Geometry Shape;
        public override Nts.Geometry ToNts() { return Shape; }
    }

    public class PolylineClass : ShapeGeometry, Polyline
    {
        public PolylineClass() { Shape = Factory.CreateLineString(); }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPolyline; } }
    }

    public class PolygonClass : ShapeGeometry, Polygon
    {
        public PolygonClass() { Shape = Factory.CreatePolygon(); }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryPolygon; } }
        /// <summary>Makes the rings valid: a self-crossing ring is split into the areas it encloses.</summary>
        public override void Simplify() { if (!Shape.IsValid) Shape = Shape.Buffer(0); }
    }

    public class MultipointClass : ShapeGeometry, Multipoint
    {
        public MultipointClass() { Shape = Factory.CreateMultiPoint(); }
        public override esriGeometryType GeometryType { get { return esriGeometryType.esriGeometryMultipoint; } }
    }

    [ComImport, Guid("F2EAB495-A6A9-4A64-AEA9-C27438194D31")]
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

    [ComImport, Guid("DE0932EF-3AFE-43EF-A451-BE03309B4D6C")]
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
