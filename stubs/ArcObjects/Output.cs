// Stand-in for the ArcObjects Output library: only the types and members this project's code calls.
// An export is a System.Drawing bitmap the map draws into, written to the file in the export's format.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using ESRI.ArcGIS.Carto;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;

namespace ESRI.ArcGIS.Output
{
    [ComImport, Guid("A73597B5-C4C1-42C3-AEE6-B583EB2FD6B4")]
    public interface IExport
    {
        string ExportFileName { get; set; }
        double Resolution { get; set; }
        IEnvelope PixelBounds { get; set; }
        string Filter { get; }
        int StartExporting();
        void FinishExporting();
        void Cleanup();
    }

    [ComImport, Guid("4981ED81-F2B1-4CC7-9880-FB295A5F32C5")]
    public interface IOutputRasterSettings
    {
        int ResampleRatio { get; set; }
    }

    [ComImport, Guid("E1B59BC2-A0D3-4B6E-8B27-E6639C29A3FD")]
    public interface IExportTIFF
    {
        bool GeoTiff { get; set; }
    }

    [ComImport, Guid("8D14CFAA-F0D9-4C28-BC35-AEF8533420FD")]
    public interface IWorldFileSettings
    {
        IEnvelope MapExtent { get; set; }
    }

    /// <summary>
    /// What the exports share: StartExporting gives a device number the map draws into
    /// (IActiveView.Output), FinishExporting writes the picture, and a world file beside it when
    /// a map extent was given.
    /// </summary>
    public abstract class ExportBase : IExport, IOutputRasterSettings, IWorldFileSettings
    {
        static readonly Dictionary<int, Graphics> devices = new Dictionary<int, Graphics>();
        static int lastDevice;
        Bitmap picture;
        int device;

        public string ExportFileName { get; set; }
        public double Resolution { get; set; } = 96;
        public IEnvelope PixelBounds { get; set; }
        public int ResampleRatio { get; set; } = 1;
        public IEnvelope MapExtent { get; set; }
        public abstract string Filter { get; }

        public static Graphics Device(int hDC) { return devices[hDC]; }

        /// <summary>
        /// Returns the next value of a counter, which is a key into the devices table and not a
        /// Windows device-context handle as in ArcObjects; code that draws gets the Graphics for it
        /// through Device.
        /// </summary>
        public int StartExporting()
        {
            picture = new Bitmap(Math.Max(1, (int)PixelBounds.Width), Math.Max(1, (int)PixelBounds.Height));
            picture.SetResolution((float)Resolution, (float)Resolution);
            device = ++lastDevice;
            devices[device] = Graphics.FromImage(picture);
            return device;
        }

        public void FinishExporting()
        {
            devices[device].Dispose();
            devices.Remove(device);
            Write(picture, LocalPath.Of(ExportFileName));
            if (MapExtent != null)
            {
                // The map extent as the map draws it on the picture: fitted to its pixels, which are square.
                var drawn = new ESRI.ArcGIS.Display.DisplayTransformationClass { VisibleBounds = MapExtent, Pixels = picture.Size }.DrawnBounds;
                double sx = drawn.Width / picture.Width, sy = drawn.Height / picture.Height;
                var lines = new[] { sx, 0, 0, -sy, drawn.XMin + sx / 2, drawn.YMax - sy / 2 };
                File.WriteAllLines(LocalPath.Of(LocalPath.WorldFileOf(ExportFileName)),
                    Array.ConvertAll(lines, v => v.ToString("R", CultureInfo.InvariantCulture)));
            }
        }

        public void Cleanup() { if (picture != null) picture.Dispose(); picture = null; }

        protected abstract void Write(Bitmap picture, string file);

        protected static byte[] Encode(Bitmap picture, ImageFormat format)
        {
            using (var stream = new MemoryStream()) { picture.Save(stream, format); return stream.ToArray(); }
        }
    }

    /// <summary>Formats System.Drawing encodes itself.</summary>
    public abstract class RasterExport : ExportBase
    {
        protected abstract ImageFormat Format { get; }
        protected override void Write(Bitmap picture, string file) { picture.Save(file, Format); }
    }

    [ComImport, Guid("495D1ED8-3A93-4AA7-955F-0FA33C15ED64"), CoClass(typeof(ExportTIFFClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportTIFF : IExport { }
    public class ExportTIFFClass : RasterExport, ExportTIFF, IExportTIFF
    {
        /// <summary>
        /// This stub only stores the flag and saves the TIFF without GeoTIFF tags, whereas
        /// ArcObjects embeds georeferencing in the file when the flag is true.
        /// </summary>
        public bool GeoTiff { get; set; }
        public override string Filter { get { return "TIFF (*.tif)|*.tif"; } }
        protected override ImageFormat Format { get { return ImageFormat.Tiff; } }
    }

    [ComImport, Guid("32E7435D-E78E-49B3-B73B-4B99AF517F65"), CoClass(typeof(ExportBMPClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportBMP : IExport { }
    public class ExportBMPClass : RasterExport, ExportBMP
    {
        public override string Filter { get { return "BMP (*.bmp)|*.bmp"; } }
        protected override ImageFormat Format { get { return ImageFormat.Bmp; } }
    }

    [ComImport, Guid("81187D8C-276E-48A7-A4D9-BE1824B53C4C"), CoClass(typeof(ExportGIFClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportGIF : IExport { }
    public class ExportGIFClass : RasterExport, ExportGIF
    {
        public override string Filter { get { return "GIF (*.gif)|*.gif"; } }
        protected override ImageFormat Format { get { return ImageFormat.Gif; } }
    }

    [ComImport, Guid("E5C8C02F-ACE5-4227-AA3A-C8E5938314F4"), CoClass(typeof(ExportJPEGClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportJPEG : IExport { }
    public class ExportJPEGClass : RasterExport, ExportJPEG
    {
        public override string Filter { get { return "JPEG (*.jpg)|*.jpg"; } }
        protected override ImageFormat Format { get { return ImageFormat.Jpeg; } }
    }

    [ComImport, Guid("3AB8E137-1928-44FE-84C5-02AB688CDA4B"), CoClass(typeof(ExportPNGClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportPNG : IExport { }
    public class ExportPNGClass : RasterExport, ExportPNG
    {
        public override string Filter { get { return "PNG (*.png)|*.png"; } }
        protected override ImageFormat Format { get { return ImageFormat.Png; } }
    }

    [ComImport, Guid("84F46BD4-7ED1-49FC-85BA-ECC894A266BC"), CoClass(typeof(ExportSVGClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportSVG : IExport { }
    /// <summary>An SVG document holding the picture as an embedded PNG.</summary>
    public class ExportSVGClass : ExportBase, ExportSVG
    {
        public override string Filter { get { return "SVG (*.svg)|*.svg"; } }
        /// <summary>
        /// The map reaches this stub only as pixels, so the SVG holds one embedded PNG, while
        /// ArcObjects writes the map's features and text as vector SVG elements.
        /// </summary>
        protected override void Write(Bitmap picture, string file)
        {
            File.WriteAllText(file, string.Format(CultureInfo.InvariantCulture,
                "<svg xmlns=\"http://www.w3.org/2000/svg\" width=\"{0}\" height=\"{1}\"><image width=\"{0}\" height=\"{1}\" href=\"data:image/png;base64,{2}\"/></svg>\n",
                picture.Width, picture.Height, Convert.ToBase64String(Encode(picture, ImageFormat.Png))));
        }
    }

    [ComImport, Guid("0514D3DB-9B0C-43F5-BFCE-95058AE490E1"), CoClass(typeof(ExportPDFClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportPDF : IExport { }
    /// <summary>A one-page PDF showing the picture as a JPEG image.</summary>
    public class ExportPDFClass : ExportBase, ExportPDF
    {
        public override string Filter { get { return "PDF (*.pdf)|*.pdf"; } }
        /// <summary>
        /// Writes a page whose only content is the picture as a JPEG, while ArcObjects writes
        /// vector graphics and text to the PDF.
        /// </summary>
        protected override void Write(Bitmap picture, string file)
        {
            var jpeg = Encode(picture, ImageFormat.Jpeg);
            double w = picture.Width * 72 / Resolution, h = picture.Height * 72 / Resolution;
            string content = string.Format(CultureInfo.InvariantCulture, "q {0:0.##} 0 0 {1:0.##} 0 0 cm /Im0 Do Q", w, h);
            var objects = new[]
            {
                "<< /Type /Catalog /Pages 2 0 R >>",
                "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                string.Format(CultureInfo.InvariantCulture, "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 {0:0.##} {1:0.##}] /Resources << /XObject << /Im0 4 0 R >> >> /Contents 5 0 R >>", w, h),
                null,
                "<< /Length " + content.Length + " >>\nstream\n" + content + "\nendstream",
            };
            using (var output = new MemoryStream())
            {
                var latin = Encoding.GetEncoding("ISO-8859-1");
                Action<string> put = s => { var b = latin.GetBytes(s); output.Write(b, 0, b.Length); };
                var offsets = new List<long>();
                put("%PDF-1.4\n");
                for (int i = 0; i < objects.Length; i++)
                {
                    offsets.Add(output.Position);
                    put((i + 1) + " 0 obj\n");
                    if (objects[i] != null) put(objects[i]);
                    else
                    {
                        put(string.Format("<< /Type /XObject /Subtype /Image /Width {0} /Height {1} /ColorSpace /DeviceRGB /BitsPerComponent 8 /Filter /DCTDecode /Length {2} >>\nstream\n", picture.Width, picture.Height, jpeg.Length));
                        output.Write(jpeg, 0, jpeg.Length);
                        put("\nendstream");
                    }
                    put("\nendobj\n");
                }
                long xref = output.Position;
                put("xref\n0 " + (objects.Length + 1) + "\n0000000000 65535 f \n");
                foreach (long o in offsets) put(o.ToString("D10") + " 00000 n \n");
                put("trailer\n<< /Size " + (objects.Length + 1) + " /Root 1 0 R >>\nstartxref\n" + xref + "\n%%EOF\n");
                File.WriteAllBytes(file, output.ToArray());
            }
        }
    }

    [ComImport, Guid("FB1907D7-9ADC-4694-9045-F167347D0953"), CoClass(typeof(ExportAIClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportAI : IExport { }
    /// <summary>Illustrator files open as PDF; this one is the same one-page PDF.</summary>
    public class ExportAIClass : ExportPDFClass, ExportAI
    {
        public override string Filter { get { return "AI (*.ai)|*.ai"; } }
    }

    [ComImport, Guid("40D27601-9410-416D-AEA6-22A357993DE5"), CoClass(typeof(ExportPSClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportPS : IExport { }
    /// <summary>An Encapsulated PostScript file painting the picture as an RGB image.</summary>
    public class ExportPSClass : ExportBase, ExportPS
    {
        public override string Filter { get { return "EPS (*.eps)|*.eps"; } }
        /// <summary>
        /// Writes the picture as hex RGB image data, while ArcObjects writes the drawing as vector
        /// PostScript.
        /// </summary>
        protected override void Write(Bitmap picture, string file)
        {
            var text = new StringBuilder();
            text.AppendFormat("%!PS-Adobe-3.0 EPSF-3.0\n%%BoundingBox: 0 0 {0} {1}\n", picture.Width, picture.Height);
            text.AppendFormat("{0} {1} scale\n{0} {1} 8 [{0} 0 0 -{1} 0 {1}] {{currentfile {2} string readhexstring pop}} false 3 colorimage\n", picture.Width, picture.Height, picture.Width * 3);
            for (int y = 0; y < picture.Height; y++)
            {
                for (int x = 0; x < picture.Width; x++) { var c = picture.GetPixel(x, y); text.AppendFormat("{0:x2}{1:x2}{2:x2}", c.R, c.G, c.B); }
                text.Append('\n');
            }
            text.Append("showpage\n%%EOF\n");
            File.WriteAllText(file, text.ToString());
        }
    }

    [ComImport, Guid("E7E99D13-8787-455F-86DA-A7A4B92D1163"), CoClass(typeof(ExportEMFClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface ExportEMF : IExport { }
    /// <summary>An enhanced metafile holding the picture as one device-independent bitmap record.</summary>
    public class ExportEMFClass : ExportBase, ExportEMF
    {
        public override string Filter { get { return "EMF (*.emf)|*.emf"; } }
        /// <summary>
        /// Writes one bitmap record, while ArcObjects writes the drawing as vector metafile
        /// records.
        /// </summary>
        protected override void Write(Bitmap picture, string file)
        {
            int w = picture.Width, h = picture.Height, stride = (w * 3 + 3) & ~3;
            var bits = new byte[stride * h];
            for (int y = 0; y < h; y++)
                for (int x = 0; x < w; x++)
                {
                    var c = picture.GetPixel(x, h - 1 - y);
                    int i = y * stride + x * 3;
                    bits[i] = c.B; bits[i + 1] = c.G; bits[i + 2] = c.R;
                }
            int mmW = (int)(w * 25.4 / Resolution), mmH = (int)(h * 25.4 / Resolution);
            int stretchSize = 80 + 40 + bits.Length, total = 108 + stretchSize + 20;
            using (var output = new BinaryWriter(File.Create(file)))
            {
                Action<int[]> ints = values => { foreach (int v in values) output.Write(v); };
                // EMR_HEADER: bounds, frame (0.01 mm), signature " EMF", version, size, record count, handles, device and its size in mm and micrometres.
                ints(new[] { 1, 108, 0, 0, w - 1, h - 1, 0, 0, mmW * 100, mmH * 100, 0x464D4520, 0x10000, total, 3 });
                output.Write((short)1); output.Write((short)0);
                ints(new[] { 0, 0, 0, w, h, mmW, mmH, 0, 0, 0, mmW * 1000, mmH * 1000 });
                // EMR_STRETCHDIBITS: the whole picture copied to the whole frame, then its BITMAPINFOHEADER and bottom-up 24-bit rows.
                ints(new[] { 81, stretchSize, 0, 0, w - 1, h - 1, 0, 0, 0, 0, w, h, 80, 40, 120, bits.Length, 0, 0x00CC0020, w, h });
                ints(new[] { 40, w, h }); output.Write((short)1); output.Write((short)24); ints(new[] { 0, bits.Length, 0, 0, 0, 0 });
                output.Write(bits);
                // EMR_EOF
                ints(new[] { 14, 20, 0, 16, 20 });
            }
        }
    }

    [ComImport, Guid("78563485-6D7E-4964-BBDA-37A61AC0F7F8")]
    public interface IPrintAndExport
    {
        void Export(IActiveView pActiveView, IExport pExport, double outputResolution, bool clipToGraphicsExtent, ITrackCancel TrackCancel);
    }

    [ComImport, Guid("D83B1387-F3D7-493F-977A-23C008B0AF61"), CoClass(typeof(PrintAndExportClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface PrintAndExport : IPrintAndExport { }

    /// <summary>Draws the active view into the export at the resolution asked, the screen's size scaled from 96 dpi.</summary>
    public class PrintAndExportClass : PrintAndExport
    {
        /// <summary>
        /// This stub ignores clipToGraphicsExtent and TrackCancel, while ArcObjects uses them to
        /// clip the output to the graphics and to let the export be cancelled.
        /// </summary>
        public void Export(IActiveView pActiveView, IExport pExport, double outputResolution, bool clipToGraphicsExtent, ITrackCancel TrackCancel)
        {
            var frame = pActiveView.ExportFrame;
            double scale = outputResolution / 96;
            var bounds = new tagRECT { right = (int)(frame.right * scale), bottom = (int)(frame.bottom * scale) };
            pExport.Resolution = outputResolution;
            pExport.PixelBounds = new EnvelopeClass { XMax = bounds.right, YMax = bounds.bottom };
            int hDC = pExport.StartExporting();
            pActiveView.Output(hDC, (int)outputResolution, ref bounds, null, null);
            pExport.FinishExporting();
        }
    }
}
