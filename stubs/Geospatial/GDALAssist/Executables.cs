// Stand-in for the outside Geospatial library, written from its callers: Executables runs GDAL's command-line
// tools (gdalinfo, ogrinfo, gdaladdo, gdalbuildvrt, gdal_rasterize) in process through libgdal.so.32's utility
// functions, taking the same argument strings and giving the text the tools print.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.Linq;
using System.Text;

namespace Geospatial.GDALAssist
{
    public static class Executables
    {
        /// <summary>gdalinfo: the report on the raster named last in args.</summary>
        public static void GdalInfo(string args, ref string stdOut, ref string stdErr, Action<char> reportStdOut, Action<char> reportStdErr, Action<Process> setProcess)
        {
            var a = Gdal.SplitArgs(args);
            string err = "", output = "";
            try
            {
                if (a.Count == 0) throw new ArgumentException("gdalinfo: no file given.");
                string file = a[a.Count - 1];
                a.RemoveAt(a.Count - 1);
                GDALSetup.EnsureRegistered();
                Gdal.CPLErrorReset();
                IntPtr ds = Gdal.GDALOpenEx(file, Gdal.GDAL_OF_RASTER, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
                if (ds == IntPtr.Zero) throw new InvalidOperationException("ERROR 4: " + Gdal.LastError());
                try
                {
                    IntPtr o = Gdal.GDALInfoOptionsNew(Gdal.Argv(a), IntPtr.Zero);
                    try { output = Gdal.TakeStr(Gdal.GDALInfo(ds, o)) ?? ""; }
                    finally { Gdal.GDALInfoOptionsFree(o); }
                }
                finally { Gdal.GDALClose(ds); }
            }
            catch (Exception ex) { err = ex.Message; }
            Emit(output, err, ref stdOut, ref stdErr, reportStdOut, reportStdErr);
        }

        /// <summary>ogrinfo: a summary of every layer of the vector file in args (as with -al -so).</summary>
        public static void OgrInfo(string args, ref string stdOut, ref string stdErr, Action<char> reportStdOut, Action<char> reportStdErr, Action<Process> setProcess)
        {
            var a = Gdal.SplitArgs(args);
            string err = "";
            var sb = new StringBuilder();
            try
            {
                string file = a.FirstOrDefault(s => !s.StartsWith("-"));
                if (file == null) throw new ArgumentException("ogrinfo: no file given.");
                GDALSetup.EnsureRegistered();
                Gdal.CPLErrorReset();
                IntPtr ds = Gdal.GDALOpenEx(file, Gdal.GDAL_OF_VECTOR, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
                if (ds == IntPtr.Zero) throw new InvalidOperationException("FAILURE: Unable to open datasource `" + file + "'. " + Gdal.LastError());
                try
                {
                    IntPtr drv = Gdal.GDALGetDatasetDriver(ds);
                    sb.AppendLine("INFO: Open of `" + file + "'");
                    sb.AppendLine("      using driver `" + Gdal.Str(Gdal.GDALGetDriverShortName(drv)) + "' successful.");
                    int n = Gdal.GDALDatasetGetLayerCount(ds);
                    for (int i = 0; i < n; i++)
                    {
                        IntPtr lyr = Gdal.GDALDatasetGetLayer(ds, i);
                        sb.AppendLine();
                        sb.AppendLine("Layer name: " + Gdal.Str(Gdal.OGR_L_GetName(lyr)));
                        sb.AppendLine("Geometry: " + Gdal.Str(Gdal.OGRGeometryTypeToName(Gdal.OGR_L_GetGeomType(lyr))));
                        sb.AppendLine("Feature Count: " + Gdal.OGR_L_GetFeatureCount(lyr, 1).ToString(CultureInfo.InvariantCulture));
                        OgrEnvelope env;
                        if (Gdal.OGR_L_GetExtent(lyr, out env, 1) == 0)
                            sb.AppendLine(string.Format(CultureInfo.InvariantCulture, "Extent: ({0:F6}, {1:F6}) - ({2:F6}, {3:F6})", env.MinX, env.MinY, env.MaxX, env.MaxY));
                        IntPtr srs = Gdal.OGR_L_GetSpatialRef(lyr);
                        if (srs != IntPtr.Zero)
                        {
                            IntPtr p;
                            Gdal.OSRExportToWktEx(srs, out p, Gdal.Argv(new[] { "MULTILINE=YES" }));
                            sb.AppendLine("Layer SRS WKT:");
                            sb.AppendLine(Gdal.TakeStr(p));
                        }
                        else sb.AppendLine("Layer SRS WKT:\n(unknown)");
                        IntPtr defn = Gdal.OGR_L_GetLayerDefn(lyr);
                        int nf = Gdal.OGR_FD_GetFieldCount(defn);
                        for (int f = 0; f < nf; f++)
                        {
                            IntPtr fd = Gdal.OGR_FD_GetFieldDefn(defn, f);
                            sb.AppendLine(Gdal.Str(Gdal.OGR_Fld_GetNameRef(fd)) + ": " + Gdal.Str(Gdal.OGR_GetFieldTypeName(Gdal.OGR_Fld_GetType(fd))));
                        }
                    }
                }
                finally { Gdal.GDALClose(ds); }
            }
            catch (Exception ex) { err = ex.Message; }
            Emit(sb.ToString(), err, ref stdOut, ref stdErr, reportStdOut, reportStdErr);
        }

        /// <summary>
        /// gdaladdo: builds overviews. Takes -r method, --config KEY VALUE, the file, then the levels; progress is
        /// printed the way gdaladdo prints it ("0...10...20...").
        /// </summary>
        public static void GdalAddo(string args, ref string stdOut, ref string stdErr, Action<char> reportStdOut, Action<char> reportStdErr, Action<Process> setProcess)
        {
            var a = Gdal.SplitArgs(args);
            string err = "";
            var outText = new StringBuilder();
            var configs = new List<string>();
            try
            {
                string method = "nearest", file = null;
                var levels = new List<int>();
                for (int i = 0; i < a.Count; i++)
                {
                    if (a[i] == "-r" && i + 1 < a.Count) method = a[++i];
                    else if (a[i] == "--config" && i + 2 < a.Count) { Gdal.CPLSetConfigOption(a[i + 1], a[i + 2]); configs.Add(a[i + 1]); i += 2; }
                    else if (a[i].StartsWith("-")) continue;
                    else if (file == null) file = a[i];
                    else levels.Add(int.Parse(a[i], CultureInfo.InvariantCulture));
                }
                if (file == null) throw new ArgumentException("gdaladdo: no file given.");
                if (method == "near") method = "nearest";
                if (levels.Count == 0) return;
                using (var r = GDALRaster.OpenForUpdate(file))
                {
                    var printer = new TermProgress(c => { outText.Append(c); reportStdOut?.Invoke(c); });
                    GdalProgressFunc cb = printer.Callback;
                    Gdal.CPLErrorReset();
                    int e = Gdal.GDALBuildOverviews(r.Handle, method.ToUpperInvariant(), levels.Count, levels.ToArray(), 0, null, cb, IntPtr.Zero);
                    GC.KeepAlive(cb);
                    if (e > Gdal.CE_Warning) throw new InvalidOperationException("ERROR: " + Gdal.LastError());
                }
            }
            catch (Exception ex) { err = ex.Message; }
            finally { foreach (var k in configs) Gdal.CPLSetConfigOption(k, null); }
            stdOut = outText.ToString();
            stdErr = err;
            if (err.Length > 0) foreach (char c in err) reportStdErr?.Invoke(c);
        }

        /// <summary>gdalbuildvrt: a mosaic VRT of the files.</summary>
        public static void GdalBuildVRT(string[] filenames, string vrtFilename, ref string stdOut, ref string stdErr, Action<char> reportStdOut, Action<char> reportStdErr, Action<Process> setProcess)
        {
            string err = "";
            var outText = new StringBuilder();
            try
            {
                GDALSetup.EnsureRegistered();
                IntPtr o = Gdal.GDALBuildVRTOptionsNew(Gdal.Argv(new string[0]), IntPtr.Zero);
                try
                {
                    var printer = new TermProgress(c => { outText.Append(c); reportStdOut?.Invoke(c); });
                    GdalProgressFunc cb = printer.Callback;
                    Gdal.GDALBuildVRTOptionsSetProgress(o, cb, IntPtr.Zero);
                    int usage;
                    Gdal.CPLErrorReset();
                    IntPtr ds = Gdal.GDALBuildVRT(vrtFilename, filenames.Length, null, Gdal.Argv(filenames), o, out usage);
                    GC.KeepAlive(cb);
                    if (ds == IntPtr.Zero) throw new InvalidOperationException("ERROR: " + Gdal.LastError());
                    Gdal.GDALClose(ds);
                }
                finally { Gdal.GDALBuildVRTOptionsFree(o); }
            }
            catch (Exception ex) { err = ex.Message; }
            stdOut = outText.ToString();
            stdErr = err;
            if (err.Length > 0) foreach (char c in err) reportStdErr?.Invoke(c);
        }

        /// <summary>gdal_rasterize: options, then the source vector file and the target raster, last.</summary>
        public static void GdalRasterize(string args, ref string stdOut, ref string stdErr)
        {
            var a = Gdal.SplitArgs(args);
            string err = "";
            var outText = new StringBuilder();
            try
            {
                if (a.Count < 2) throw new ArgumentException("gdal_rasterize: source and target files are needed.");
                string dst = a[a.Count - 1], src = a[a.Count - 2];
                a.RemoveRange(a.Count - 2, 2);
                GDALSetup.EnsureRegistered();
                IntPtr srcDs = Gdal.GDALOpenEx(src, Gdal.GDAL_OF_VECTOR, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
                if (srcDs == IntPtr.Zero) throw new InvalidOperationException("ERROR: Unable to open " + src + ": " + Gdal.LastError());
                try
                {
                    IntPtr o = Gdal.GDALRasterizeOptionsNew(Gdal.Argv(a), IntPtr.Zero);
                    if (o == IntPtr.Zero) throw new ArgumentException("gdal_rasterize: " + Gdal.LastError());
                    try
                    {
                        var printer = new TermProgress(c => outText.Append(c));
                        GdalProgressFunc cb = printer.Callback;
                        Gdal.GDALRasterizeOptionsSetProgress(o, cb, IntPtr.Zero);
                        int usage;
                        Gdal.CPLErrorReset();
                        IntPtr ds = Gdal.GDALRasterize(dst, IntPtr.Zero, srcDs, o, out usage);
                        GC.KeepAlive(cb);
                        if (ds == IntPtr.Zero) throw new InvalidOperationException("ERROR: " + Gdal.LastError());
                        Gdal.GDALClose(ds);
                    }
                    finally { Gdal.GDALRasterizeOptionsFree(o); }
                }
                finally { Gdal.GDALClose(srcDs); }
            }
            catch (Exception ex) { err = ex.Message; }
            stdOut = outText.ToString();
            stdErr = err;
        }

        private static void Emit(string output, string err, ref string stdOut, ref string stdErr, Action<char> reportStdOut, Action<char> reportStdErr)
        {
            stdOut = output;
            stdErr = err;
            if (reportStdOut != null) foreach (char c in output) reportStdOut(c);
            if (reportStdErr != null) foreach (char c in err) reportStdErr(c);
        }
    }

    /// <summary>Prints GDAL progress as GDAL's command-line tools do: "0...10...20...30...40...50...60...70...80...90...100 - done."</summary>
    internal class TermProgress
    {
        private readonly Action<char> _write;
        private int _lastTick = -1;

        public TermProgress(Action<char> write) { _write = write; }

        public int Callback(double complete, IntPtr message, IntPtr data)
        {
            int tick = (int)Math.Floor(Math.Max(0, Math.Min(1, complete)) * 40.0);
            while (_lastTick < tick)
            {
                _lastTick++;
                string s = _lastTick % 4 == 0 ? (_lastTick / 4 * 10).ToString(CultureInfo.InvariantCulture) : ".";
                if (_lastTick == 40) s += " - done.\n";
                foreach (char c in s) _write(c);
            }
            return 1;
        }
    }
}
