// Stand-in for the ArcObjects Display library: only the types and members this project's code calls.
// Symbols hold what the code sets; the screen display draws on the host's map panel with System.Drawing.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using Nts = NetTopologySuite.Geometries;

namespace ESRI.ArcGIS.Display
{
    public enum esriSimpleMarkerStyle { esriSMSCircle = 0, esriSMSSquare = 1, esriSMSCross = 2, esriSMSX = 3, esriSMSDiamond = 4 }
    public enum esriSimpleFillStyle { esriSFSSolid = 0, esriSFSNull = 1, esriSFSHollow = 1, esriSFSDiagonalCross = 7 }
    public enum esriRasterOpCode { esriROPCopyPen = 13, esriROPNotXOrPen = 10, esriROPXOrPen = 7 }
    public enum esriScreenCache { esriNoScreenCache = -1, esriAllScreenCaches = -2 }

    [ComImport, Guid("E8BB85BC-A5BD-4C13-994D-2F4A54BAC369")] public interface IDisplay { }
    [ComImport, Guid("58F8911E-16DB-4F3F-9F8C-F21A97288AD1")] public interface IEnumConnectionPoints { }
    [ComImport, Guid("E28D3ACC-0F11-48A9-BCA2-70EED1FBEA6A")] public interface IConnectionPoint { }

    [ComImport, Guid("B94D50FB-385E-4376-8C48-7A625AC07B7F")]
    public interface IConnectionPointContainer
    {
        void EnumConnectionPoints(out IEnumConnectionPoints ppEnum);
        void FindConnectionPoint(ref Guid riid, out IConnectionPoint ppCP);
    }

    [ComImport, Guid("A792FA53-5ACC-439B-983C-43BFB7A7F14F")] public interface IColor { }

    [ComImport, Guid("BDDF668C-F70B-444E-ACB7-B49409536A62")]
    public interface IRgbColor : IColor
    {
        int Red { get; set; }
        int Green { get; set; }
        int Blue { get; set; }
    }

    [ComImport, Guid("24D977F0-E23D-4D68-8E01-768072D95107"), CoClass(typeof(RgbColorClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface RgbColor : IRgbColor { }

    public class RgbColorClass : RgbColor
    {
        public int Red { get; set; }
        public int Green { get; set; }
        public int Blue { get; set; }
        public static Color ToColor(IColor c, Color otherwise) { return c is IRgbColor rgb ? Color.FromArgb(rgb.Red & 255, rgb.Green & 255, rgb.Blue & 255) : otherwise; }
    }

    [ComImport, Guid("46A08904-F2B0-4E4D-9F56-F4D1DB4463EE")]
    public interface ISymbol
    {
        esriRasterOpCode ROP2 { get; set; }
    }

    [ComImport, Guid("0CE87911-13DD-4116-BACF-144D78561ABD")]
    public interface IMarkerSymbol : ISymbol
    {
        IColor Color { get; set; }
        double Size { get; set; }
    }

    [ComImport, Guid("9C50BB9F-C5BE-4F19-AB12-7E66449A5850")]
    public interface ISimpleMarkerSymbol : IMarkerSymbol
    {
        esriSimpleMarkerStyle Style { get; set; }
        bool Outline { get; set; }
    }

    [ComImport, Guid("566F6335-C5A3-410F-B2B2-CA1D1FD6FDBF")]
    public interface ILineSymbol : ISymbol
    {
        IColor Color { get; set; }
        double Width { get; set; }
    }

    [ComImport, Guid("E2BB7CFF-ACF7-4BB7-857B-4FA7D71D2F58")] public interface ISimpleLineSymbol : ILineSymbol { }

    [ComImport, Guid("6A146BEB-D036-40CB-AA83-71FBBFCCC693")]
    public interface IFillSymbol : ISymbol
    {
        IColor Color { get; set; }
        ILineSymbol Outline { get; set; }
    }

    [ComImport, Guid("39233C58-8105-4460-B8A2-B67A29EC60D7")]
    public interface ISimpleFillSymbol : IFillSymbol
    {
        esriSimpleFillStyle Style { get; set; }
    }

    [ComImport, Guid("0A37F6AA-F2CF-4A5A-B23A-D88C105E2ED6"), CoClass(typeof(SimpleMarkerSymbolClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface SimpleMarkerSymbol : ISimpleMarkerSymbol { }
    [ComImport, Guid("88F316F5-FB2F-4C1D-9B79-A18D8F127351"), CoClass(typeof(SimpleLineSymbolClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface SimpleLineSymbol : ISimpleLineSymbol { }
    [ComImport, Guid("27F1795F-E8A5-439F-8AA9-71F4CB702661"), CoClass(typeof(SimpleFillSymbolClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface SimpleFillSymbol : ISimpleFillSymbol { }

    public class SimpleMarkerSymbolClass : SimpleMarkerSymbol
    {
        public esriRasterOpCode ROP2 { get; set; }
        public IColor Color { get; set; }
        public double Size { get; set; } = 8;
        public esriSimpleMarkerStyle Style { get; set; }
        public bool Outline { get; set; }
    }

    public class SimpleLineSymbolClass : SimpleLineSymbol
    {
        public esriRasterOpCode ROP2 { get; set; }
        public IColor Color { get; set; }
        public double Width { get; set; } = 1;
    }

    public class SimpleFillSymbolClass : SimpleFillSymbol
    {
        public esriRasterOpCode ROP2 { get; set; }
        public IColor Color { get; set; }
        public ILineSymbol Outline { get; set; } = new SimpleLineSymbolClass();
        public esriSimpleFillStyle Style { get; set; }
    }

    [ComImport, Guid("E3624E0A-C247-4147-B05D-45879F51BB12")]
    public interface IChartSymbol
    {
        double MaxValue { get; set; }
    }

    [ComImport, Guid("9B53BD1D-D376-4DF0-A34B-DE899B5CB418")]
    public interface IBarChartSymbol
    {
        double Width { get; set; }
    }

    [ComImport, Guid("D471ED19-1FFC-4BE1-BAF3-3914CDB48771")]
    public interface I3DChartSymbol
    {
        bool Display3D { get; set; }
    }

    [ComImport, Guid("1C7CB5E7-1019-4EA8-9903-191BE5FA6F3E")]
    public interface ISymbolArray
    {
        int SymbolCount { get; }
        void AddSymbol(ISymbol Symbol);
    }

    [ComImport, Guid("167D5D8F-3CB1-4906-9CBB-0C4B273F437F"), CoClass(typeof(BarChartSymbolClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface BarChartSymbol : IBarChartSymbol { }

    /// <summary>A bar per field, scaled so MaxValue reaches Size; one fill symbol per bar.</summary>
    public class BarChartSymbolClass : BarChartSymbol, IChartSymbol, IMarkerSymbol, ISymbolArray, I3DChartSymbol
    {
        public readonly List<ISymbol> Symbols = new List<ISymbol>();
        public double Width { get; set; }
        public double MaxValue { get; set; }
        public double Size { get; set; }
        public IColor Color { get; set; }
        public esriRasterOpCode ROP2 { get; set; }
        public bool Display3D { get; set; }
        public int SymbolCount { get { return Symbols.Count; } }
        public void AddSymbol(ISymbol Symbol) { Symbols.Add(Symbol); }
    }

    [ComImport, Guid("D877C0FE-C6F9-47D6-A017-F5565FD38935")]
    public interface IAlgorithmicColorRamp
    {
        int Size { get; set; }
        IColor FromColor { get; set; }
        IColor ToColor { get; set; }
        void CreateRamp(out bool ok);
        [IndexerName("Color")] IColor this[int index] { get; }
    }

    [ComImport, Guid("CB647B8F-60AB-4803-8FBC-05E458704EFB"), CoClass(typeof(AlgorithmicColorRampClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface AlgorithmicColorRamp : IAlgorithmicColorRamp { }

    /// <summary>Colours evenly spaced from FromColor to ToColor.</summary>
    public class AlgorithmicColorRampClass : AlgorithmicColorRamp
    {
        public int Size { get; set; }
        public IColor FromColor { get; set; }
        public IColor ToColor { get; set; }
        public void CreateRamp(out bool ok) { ok = Size > 0 && FromColor is IRgbColor && ToColor is IRgbColor; }
        [IndexerName("Color")]
        public IColor this[int index]
        {
            get
            {
                var a = (IRgbColor)FromColor; var b = (IRgbColor)ToColor;
                // Colours are blended linearly in RGB here, whereas the library ramp follows its
                // Algorithm setting. With Size 5, index 2 gives t = 0.5, midway between FromColor
                // and ToColor.
                double t = Size > 1 ? (double)index / (Size - 1) : 0;
                return new RgbColorClass { Red = (int)(a.Red + t * (b.Red - a.Red)), Green = (int)(a.Green + t * (b.Green - a.Green)), Blue = (int)(a.Blue + t * (b.Blue - a.Blue)) };
            }
        }
    }

    [ComImport, Guid("0497793C-273E-460E-82DE-9CA46F420046")]
    public interface IDisplayTransformation
    {
        IEnvelope VisibleBounds { get; set; }
        tagRECT DeviceFrame { get; }
        IPoint ToMapPoint(int X, int Y);
        void FromMapPoint(IPoint mapPoint, out int X, out int Y);
    }

    /// <summary>Maps the visible map extent onto the pixels of the map panel, keeping the aspect ratio.</summary>
    public class DisplayTransformationClass : IDisplayTransformation
    {
        public IEnvelope VisibleBounds { get; set; } = new EnvelopeClass { XMax = 1, YMax = 1 };
        /// <summary>
        /// The panel size stays 800 by 600 until the host sets Pixels, where ArcObjects takes the
        /// device frame from its window.
        /// </summary>
        public Size Pixels = new Size(800, 600);

        public tagRECT DeviceFrame { get { return new tagRECT { right = Pixels.Width, bottom = Pixels.Height }; } }

        /// <summary>Map units per pixel.</summary>
        public double Scale { get { return Math.Max(VisibleBounds.Width / Math.Max(1, Pixels.Width), VisibleBounds.Height / Math.Max(1, Pixels.Height)); } }

        double Left { get { return (VisibleBounds.XMin + VisibleBounds.XMax) / 2 - Pixels.Width * Scale / 2; } }
        double Top { get { return (VisibleBounds.YMin + VisibleBounds.YMax) / 2 + Pixels.Height * Scale / 2; } }

        public IEnvelope DrawnBounds { get { return new EnvelopeClass { XMin = Left, XMax = Left + Pixels.Width * Scale, YMin = Top - Pixels.Height * Scale, YMax = Top }; } }
        public IPoint ToMapPoint(int X, int Y) { return new PointClass { X = Left + X * Scale, Y = Top - Y * Scale }; }
        public void FromMapPoint(IPoint mapPoint, out int X, out int Y) { var p = ToPixel(mapPoint.X, mapPoint.Y); X = (int)p.X; Y = (int)p.Y; }
        public PointF ToPixel(double x, double y) { return new PointF((float)((x - Left) / Scale), (float)((Top - y) / Scale)); }
    }

    [ComImport, Guid("1859D23C-7B64-4ED1-85FD-6934650833E6")]
    public interface IAppDisplay
    {
        IDisplayTransformation DisplayTransformation { get; }
    }

    [ComImport, Guid("8C8D6A22-7421-4DCD-976B-F7DD37AFAAD0")]
    public interface IScreenDisplay : IDisplay
    {
        int hDC { get; }
        IDisplayTransformation DisplayTransformation { get; }
        void StartDrawing(int hDC, short cacheID);
        void FinishDrawing();
        void SetSymbol(ISymbol sym);
        void DrawPolygon(IGeometry Polygon);
        void DrawPolyline(IGeometry Polyline);
        void DrawPoint(IGeometry Point);
    }

    /// <summary>
    /// Draws on the map panel the host hands it (Surface), straight away, with the symbol last set;
    /// the next refresh of the panel repaints the map over it.
    /// </summary>
    public class ScreenDisplayClass : IScreenDisplay, IAppDisplay
    {
        public Control Surface;
        public readonly DisplayTransformationClass Transformation = new DisplayTransformationClass();
        ISymbol symbol;
        Graphics graphics;

        /// <summary>
        /// Always 0 in this stub, where the library returns the handle of the display's device
        /// context.
        /// </summary>
        public int hDC { get { return 0; } }
        public IDisplayTransformation DisplayTransformation { get { return Transformation; } }

        /// <summary>
        /// The hDC and cacheID arguments are ignored, and drawing goes straight onto the Surface
        /// control rather than into the given device context or screen cache as in ArcObjects.
        /// </summary>
        public void StartDrawing(int hDC, short cacheID) { if (Surface != null && Surface.IsHandleCreated) graphics = Surface.CreateGraphics(); }
        public void FinishDrawing() { if (graphics != null) graphics.Dispose(); graphics = null; }
        public void SetSymbol(ISymbol sym) { symbol = sym; }
        public void DrawPolygon(IGeometry Polygon) { Draw(Polygon); }
        public void DrawPolyline(IGeometry Polyline) { Draw(Polyline); }
        public void DrawPoint(IGeometry Point) { Draw(Point); }

        void Draw(IGeometry shape)
        {
            if (graphics == null || shape == null) return;
            var color = Color.Green;
            if (symbol is IFillSymbol f) color = RgbColorClass.ToColor(f.Color, color);
            else if (symbol is ILineSymbol l) color = RgbColorClass.ToColor(l.Color, color);
            else if (symbol is IMarkerSymbol m) color = RgbColorClass.ToColor(m.Color, color);
            // Only the symbol's colour is used; ROP2, width, size and style are ignored. So every
            // outline is 2 pixels wide and every fill half transparent, whereas ArcObjects draws
            // with all symbol properties.
            Painter.Draw(graphics, Transformation, GeometryBase.ToNts(shape), symbol is IFillSymbol ? new SolidBrush(Color.FromArgb(128, color)) : null, new Pen(color, 2));
        }
    }

    /// <summary>Draws shapes with System.Drawing through a display transformation.</summary>
    public static class Painter
    {
        public static void Draw(Graphics g, DisplayTransformationClass t, Nts.Geometry shape, Brush fill, Pen pen)
        {
            for (int n = 0; n < shape.NumGeometries; n++)
            {
                var part = shape.GetGeometryN(n);
                if (part is Nts.Polygon polygon)
                {
                    using (var path = new System.Drawing.Drawing2D.GraphicsPath(System.Drawing.Drawing2D.FillMode.Alternate))
                    {
                        foreach (var ring in new[] { polygon.ExteriorRing }.Concat(polygon.InteriorRings))
                            if (ring.NumPoints > 1) path.AddPolygon(ring.Coordinates.Select(c => t.ToPixel(c.X, c.Y)).ToArray());
                        if (fill != null) g.FillPath(fill, path);
                        if (pen != null) g.DrawPath(pen, path);
                    }
                }
                else if (part is Nts.LineString line && line.NumPoints > 1 && pen != null)
                    g.DrawLines(pen, line.Coordinates.Select(c => t.ToPixel(c.X, c.Y)).ToArray());
                else if (part is Nts.Point p && !p.IsEmpty)
                {
                    var at = t.ToPixel(p.X, p.Y);
                    // Points always become 7-pixel squares, whatever the marker style or size,
                    // unlike the library's marker symbols.
                    g.FillRectangle(fill ?? (pen != null ? new SolidBrush(pen.Color) : Brushes.Black), at.X - 3, at.Y - 3, 7, 7);
                }
            }
        }
    }

    [ComImport, Guid("EC59D830-78FF-478B-AAC3-06B1851330A8")]
    public interface IRubberBand
    {
        IGeometry TrackNew(IScreenDisplay ScreenDisplay, ISymbol symbol);
    }

    [ComImport, Guid("20B3062E-4698-44AD-B399-41ADA50D22DF"), CoClass(typeof(RubberPolygonClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface RubberPolygon : IRubberBand { }

    /// <summary>
    /// Takes the point under the mouse, then the clicks on the map panel, as the vertices of a polygon
    /// until a double click. A test hands it the polygon to return instead, through Next.
    /// </summary>
    public class RubberPolygonClass : RubberPolygon
    {
        public static IGeometry Next;
        /// <summary>True while clicks on the map panel are being taken as vertices.</summary>
        public static bool Tracking { get; private set; }

        /// <summary>
        /// The symbol argument is unused and only clicks are taken, with red lines drawn between
        /// them, where ArcObjects draws rubber-band feedback with the given symbol as the mouse
        /// moves.
        /// </summary>
        public IGeometry TrackNew(IScreenDisplay ScreenDisplay, ISymbol symbol)
        {
            // A polygon set in Next is returned once and cleared, with no tracking at all.
            if (Next != null) { var handed = Next; Next = null; return handed; }
            var display = (ScreenDisplayClass)ScreenDisplay;
            var surface = display.Surface;
            var points = new List<Nts.Coordinate>();
            bool done = false;
            var start = surface.PointToClient(Control.MousePosition);
            var first = display.Transformation.ToMapPoint(start.X, start.Y);
            points.Add(new Nts.Coordinate(first.X, first.Y));
            MouseEventHandler click = (s, e) =>
            {
                var p = display.Transformation.ToMapPoint(e.X, e.Y);
                points.Add(new Nts.Coordinate(p.X, p.Y));
                if (e.Clicks > 1) done = true;
                using (var g = surface.CreateGraphics())
                    for (int i = 1; i < points.Count; i++) g.DrawLine(Pens.Red, display.Transformation.ToPixel(points[i - 1].X, points[i - 1].Y), display.Transformation.ToPixel(points[i].X, points[i].Y));
            };
            surface.MouseDown += click;
            Tracking = true;
            try { while (!done && !surface.IsDisposed) { Application.DoEvents(); System.Threading.Thread.Sleep(10); } }
            finally { surface.MouseDown -= click; Tracking = false; }
            if (points.Count < 3) return new PolygonClass();
            points.Add(points[0]);
            return new PolygonClass { Shape = GeometryBase.Factory.CreatePolygon(points.ToArray()) };
        }
    }

    [ComImport, Guid("FC0432E1-A364-47B8-92FF-0BD7F4CE6C6C")] public interface INewEnvelopeFeedback { }
}
