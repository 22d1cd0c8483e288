// Stand-in for the ArcObjects AnalysisTools library: the Update and Identity overlays, computed with
// NetTopologySuite. Pieces smaller than the tolerance (slivers of coincident boundaries) are dropped.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geoprocessor;
using Nts = NetTopologySuite.Geometries;

namespace ESRI.ArcGIS.AnalysisTools
{
    static class Overlay
    {
        const double Tolerance = 1e-6;

        /// <summary>The attribute fields of a class: not its OID, shape or derived fields.</summary>
        public static List<FieldClass> Attributes(TableClass t)
        {
            return t.FieldList.List.Where(f => f.Editable && f.Type != esriFieldType.esriFieldTypeGeometry).ToList();
        }

        public static TableClass Create(string path, TableClass shapeSource, IEnumerable<FieldClass> attributes)
        {
            string name;
            var ws = Geoprocessor.Geoprocessor.Workspace(path, out name);
            if (((IWorkspace2)ws)[esriDatasetType.esriDTFeatureClass, name]) throw new COMException("Output " + path + " already exists");
            var fields = new FieldsClass();
            fields.AddField(shapeSource.FieldList.List[shapeSource.ShapeIndex].Copy("Shape"));
            foreach (var f in attributes) fields.AddField(f);
            if (ws.Kind == WorkspaceKind.FileGDB) { fields.AddField(new FieldClass("Shape_Length", esriFieldType.esriFieldTypeDouble)); fields.AddField(new FieldClass("Shape_Area", esriFieldType.esriFieldTypeDouble)); }
            return (TableClass)ws.CreateFeatureClass(name, fields, null, null, esriFeatureType.esriFTSimple, "Shape", "");
        }

        /// <summary>Adds a piece whose values come, by field name, from the source rows given.</summary>
        public static void Add(TableClass output, Nts.Geometry shape, params Tuple<TableClass, object[]>[] sources)
        {
            shape = ESRI.ArcGIS.Geometry.GeometryBase.Factory.BuildGeometry(Enumerable.Range(0, shape.NumGeometries).Select(shape.GetGeometryN).OfType<Nts.Polygon>().ToList());
            if (shape.IsEmpty || shape.Area < Tolerance) return;
            var values = new object[output.FieldList.FieldCount];
            values[output.ShapeIndex] = shape;
            foreach (var source in sources)
                foreach (var f in Attributes(source.Item1))
                {
                    int i = output.FindField(f.Name);
                    if (i >= 0 && values[i] == null) values[i] = source.Item2[source.Item1.FindField(f.Name)];
                }
            output.Insert(values);
        }

        public static IEnumerable<Tuple<int, Nts.Geometry>> Shapes(TableClass t)
        {
            return t.OIDs.Select(oid => Tuple.Create(oid, t.Values(oid)[t.ShapeIndex] as Nts.Geometry)).Where(s => s.Item2 != null);
        }
    }

    /// <summary>The input features with the update features laid over them: each update feature cuts its area out of the input and takes its place, keeping its values in the fields both share.</summary>
    public class Update : IGPProcess
    {
        public object in_features { get; set; }
        public object update_features { get; set; }
        public object out_feature_class { get; set; }

        public void Run()
        {
            var input = Geoprocessor.Geoprocessor.Open((string)in_features);
            var update = Geoprocessor.Geoprocessor.Open((string)update_features);
            var output = Overlay.Create((string)out_feature_class, input, Overlay.Attributes(input).Select(f => f.Copy(f.Name)));
            var cover = NetTopologySuite.Operation.Union.CascadedPolygonUnion.Union(Overlay.Shapes(update).Select(s => s.Item2).ToList());
            foreach (var s in Overlay.Shapes(input))
                Overlay.Add(output, cover == null ? s.Item2 : s.Item2.Difference(cover), Tuple.Create(input, input.Values(s.Item1)));
            foreach (var s in Overlay.Shapes(update))
                Overlay.Add(output, s.Item2, Tuple.Create(update, update.Values(s.Item1)));
        }
    }

    /// <summary>The input features split where the identity features cross them; each piece keeps the input's values and takes those of the identity feature it lies in (nulls where none).</summary>
    public class Identity : IGPProcess
    {
        public object in_features { get; set; }
        public object identity_features { get; set; }
        public object out_feature_class { get; set; }

        public void Run()
        {
            var input = Geoprocessor.Geoprocessor.Open((string)in_features);
            var identity = Geoprocessor.Geoprocessor.Open((string)identity_features);
            var inputFields = Overlay.Attributes(input);
            var output = Overlay.Create((string)out_feature_class, input,
                inputFields.Select(f => f.Copy(f.Name)).Concat(Overlay.Attributes(identity).Where(f => !inputFields.Any(g => g.Name.Equals(f.Name, StringComparison.OrdinalIgnoreCase))).Select(f => f.Copy(f.Name))));
            var others = Overlay.Shapes(identity).ToList();
            foreach (var s in Overlay.Shapes(input))
            {
                var rest = s.Item2;
                foreach (var o in others.Where(o => o.Item2.Intersects(s.Item2)))
                {
                    Overlay.Add(output, s.Item2.Intersection(o.Item2), Tuple.Create(input, input.Values(s.Item1)), Tuple.Create(identity, identity.Values(o.Item1)));
                    rest = rest.Difference(o.Item2);
                }
                Overlay.Add(output, rest, Tuple.Create(input, input.Values(s.Item1)));
            }
        }
    }
}
