// Stand-in for the ArcObjects Catalog library: only the types and members this project's code calls.
// A layer file here is plain text in the stand-in's own format: key=value lines giving a
// class-breaks renderer (renderer=ClassBreaks, field=NAME, breaks=b1,b2,... ascending upper bounds).
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Catalog
{
    [ComImport, Guid("EB6F2D9A-62C6-4BAE-8BA4-380DAFCC4AAB")]
    public interface IGxFile
    {
        string Path { get; set; }
    }

    [ComImport, Guid("97DD1D71-1346-4EF7-B9FF-D1922E93821C")]
    public interface IGxLayer
    {
        ILayer Layer { get; }
    }

    [ComImport, Guid("DA9AC505-3190-4353-8115-C42DBB08CFF4"), CoClass(typeof(GxLayerClass)), TypeLibType(TypeLibTypeFlags.FCanCreate)] public interface GxLayer : IGxLayer { }

    /// <summary>A layer file; its Layer is Nothing when the file is missing.</summary>
    public class GxLayerClass : GxLayer, IGxFile
    {
        public string Path { get; set; }

        public ILayer Layer
        {
            get
            {
                if (Path == null || !File.Exists(Path)) return null;
                var settings = File.ReadAllLines(Path).Select(l => l.Trim()).Where(l => l.Length > 0 && !l.StartsWith("#"))
                    .Select(l => l.Split(new[] { '=' }, 2)).ToDictionary(kv => kv[0].Trim(), kv => kv[1].Trim(), StringComparer.OrdinalIgnoreCase);
                var renderer = new ClassBreaksRendererClass { Field = settings["field"] };
                renderer.Breaks.AddRange(settings["breaks"].Split(',').Select(b => double.Parse(b, CultureInfo.InvariantCulture)));
                return new FeatureLayerClass { Name = System.IO.Path.GetFileNameWithoutExtension(Path), Renderer = renderer };
            }
        }
    }
}
