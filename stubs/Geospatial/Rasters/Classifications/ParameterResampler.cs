// Stand-in for the outside Geospatial library: parameter rasters from a classification (Geospatial.Rasters.Classifications),
// written from their callers.
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Rasters.Classifications
{
    /// <summary>A polygon whose parameter values replace the base values inside it.</summary>
    public class ParameterizedPolygon
    {
        public Polygon Polygon { get; }
        public ParameterSet Parameters { get; }

        public ParameterizedPolygon(Polygon polygon, ParameterSet parameters)
        {
            Polygon = polygon;
            Parameters = parameters;
        }
    }

    /// <summary>Rasters of parameter values: each cell's class ID gives a class name, and the parameter's value for
    /// that name is the cell value. Override polygons replace the value where they give one for the class
    /// (the first polygon in the list holding the cell wins). One profile per base parameter.</summary>
    public class ParameterResampler
    {
        private readonly IClassificationResampler _classes;
        private readonly List<ParameterizedPolygon> _overrides;

        public List<Parameter> BaseVariables { get; }

        public ParameterResampler(IClassificationResampler classes, ParameterSet baseParameters, IList<ParameterizedPolygon> overrides)
        {
            _classes = classes;
            BaseVariables = baseParameters?.Parameters.ToList() ?? new List<Parameter>();
            _overrides = overrides?.ToList() ?? new List<ParameterizedPolygon>();
        }

        public int ProfileCount => BaseVariables.Count;

        public List<string> ProfileNames => BaseVariables.Select(p => p.VariableName).ToList();

        public Extent ValidExtent => _classes.ValidExtent;

        private float ValueFor(int profileIndex, int classId, Point at)
        {
            string cls = _classes.Classification?.GetName(classId);
            if (cls == null) return float.NaN;
            string variable = BaseVariables[profileIndex].VariableName;
            foreach (var o in _overrides)
            {
                var ext = o.Polygon.Extent;
                if (ext == null || !ext.Contains(at) || !o.Polygon.Contains(at.X, at.Y)) continue;
                var p = o.Parameters?[variable];
                if (p != null && p.Values.TryGetValue(cls, out float ov)) return ov;
                break;
            }
            return BaseVariables[profileIndex].Values.TryGetValue(cls, out float v) ? v : float.NaN;
        }

        /// <summary>Values of one parameter on the target grid of args; NaN where no class or no value.</summary>
        public T[] Resample<T>(ResampleArgs args, int profileIndex) where T : struct
        {
            int[] ids = null;
            _classes.Resample(args, ref ids);
            var rd = args.Target;
            var rv = new T[ids.Length];
            for (int r = 0; r < rd.Rows; r++)
                for (int c = 0; c < rd.Cols; c++)
                {
                    long i = (long)r * rd.Cols + c;
                    rv[i] = Num<T>.FromD(ValueFor(profileIndex, ids[i], rd.CellCenter(r, c)));
                }
            return rv;
        }

        /// <summary>Reports, for a point, its class and where each parameter value there comes from.</summary>
        public void Blame(Point pt, Utility.Progress.ProgressReporter prog)
        {
            // A one-cell grid centred on the point gives the class there.
            var rd = new RasterDefinition(new Point(pt.X - 0.5, pt.Y + 0.5), 1.0, 1, 1);
            int[] ids = null;
            _classes.Resample(new ResampleArgs(rd), ref ids);
            string cls = _classes.Classification?.GetName(ids[0]);
            if (cls == null)
            {
                prog.ReportMessage("No classification at (" + pt.X + ", " + pt.Y + ").");
                return;
            }
            prog.ReportMessage("Class at (" + pt.X + ", " + pt.Y + "): " + cls + " (ID " + ids[0] + ")");
            for (int i = 0; i < BaseVariables.Count; i++)
            {
                string variable = BaseVariables[i].VariableName;
                string source = "base table";
                int overrideIndex = 0;
                foreach (var o in _overrides)
                {
                    overrideIndex++;
                    var ext = o.Polygon.Extent;
                    if (ext == null || !ext.Contains(pt) || !o.Polygon.Contains(pt.X, pt.Y)) continue;
                    var p = o.Parameters?[variable];
                    if (p != null && p.Values.ContainsKey(cls)) source = "override polygon " + overrideIndex;
                    break;
                }
                float v = ValueFor(i, ids[0], pt);
                prog.ReportMessage("  " + variable + " = " + (float.IsNaN(v) ? "(no value)" : v.ToString()) + " from " + source);
            }
        }
    }
}
