// Stand-in for the outside Geospatial library, written from its callers: GDALRaster opens any raster GDAL
// reads (libgdal.so.32) and gives its bands, no-data values, grid, projection, sub-datasets, metadata,
// statistics and histograms, plain and warped reads (through GDAL's warper), and builds VRTs.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using Geospatial.Rasters;
using Geospatial.Vectors;

namespace Geospatial.GDALAssist
{
    public partial class GDALRaster : IDisposable
    {
        private IntPtr _ds;
        private Projection _override;

        /// <summary>Opens a raster (file name, or a GDAL connection string such as a sub-dataset name) read-only.</summary>
        public GDALRaster(string filename)
        {
            GDALSetup.EnsureRegistered();
            Filename = filename;
            Gdal.CPLErrorReset();
            _ds = Gdal.GDALOpenEx(filename, Gdal.GDAL_OF_RASTER, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            if (_ds == IntPtr.Zero)
                throw new IOException("GDAL could not open " + filename + ": " + Gdal.LastError());
        }

        /// <summary>
        /// A one-band raster held in memory: values row-major (width x height), origin at the top-left corner
        /// (left, top), square cells.
        /// </summary>
        public GDALRaster(float[] values, int width, int height, Projection projection, double left, double top, double cellSize)
        {
            GDALSetup.EnsureRegistered();
            if (values == null || values.Length < (long)width * height) throw new ArgumentException("values must hold width x height cells");
            IntPtr drv = Gdal.GDALGetDriverByName("MEM");
            _ds = Gdal.GDALCreate(drv, "", width, height, 1, Gdal.GDT_Float32, null);
            if (_ds == IntPtr.Zero) throw new InvalidOperationException("Could not create an in-memory raster: " + Gdal.LastError());
            Filename = "";
            Gdal.GDALSetGeoTransform(_ds, new[] { left, cellSize, 0, top, 0, -cellSize });
            if (projection != null && projection.HasSrs) Gdal.GDALSetProjection(_ds, projection.GetWKT());
            IntPtr band = Gdal.GDALGetRasterBand(_ds, 1);
            WriteBand(band, values, width, height);
        }

        private GDALRaster(IntPtr ds, string filename)
        {
            _ds = ds;
            Filename = filename;
        }

        public string Filename { get; }

        internal IntPtr Handle
        {
            get
            {
                if (_ds == IntPtr.Zero) throw new ObjectDisposedException(nameof(GDALRaster));
                return _ds;
            }
        }

        public string DriverShortName => Gdal.Str(Gdal.GDALGetDriverShortName(Gdal.GDALGetDatasetDriver(Handle))) ?? "";
        public string DriverLongName => Gdal.Str(Gdal.GDALGetDriverLongName(Gdal.GDALGetDatasetDriver(Handle))) ?? "";
        public int PixelsWide => Gdal.GDALGetRasterXSize(Handle);
        public int PixelsTall => Gdal.GDALGetRasterYSize(Handle);

        public int GetBandCount() => Gdal.GDALGetRasterCount(Handle);

        private IntPtr Band(int bandNumber)
        {
            IntPtr b = Gdal.GDALGetRasterBand(Handle, bandNumber);
            if (b == IntPtr.Zero) throw new ArgumentOutOfRangeException(nameof(bandNumber), "No band " + bandNumber + " in " + Filename);
            return b;
        }

        /// <summary>The GDAL geotransform: origin x, pixel width, row rotation, origin y, column rotation, pixel height.</summary>
        public double[] GetGeoTransform()
        {
            var gt = new double[6];
            if (Gdal.GDALGetGeoTransform(Handle, gt) != Gdal.CE_None) { gt = new double[] { 0, 1, 0, 0, 0, 1 }; }
            return gt;
        }

        public double GetCellSizeX() => Math.Abs(GetGeoTransform()[1]);
        public double GetCellSizeY() => Math.Abs(GetGeoTransform()[5]);

        /// <summary>The .NET type of the first band's cells, or Nothing for types with none (complex numbers).</summary>
        public Type GetDataType() => GetBandCount() == 0 ? null : Gdal.TypeOf(Gdal.GDALGetRasterDataType(Band(1)));

        /// <summary>The projection set by SetOverrideProjection, else the file's own (NoSRS when it has none).</summary>
        public Projection GetProjection()
        {
            if (_override != null) return _override;
            return Projection.FromDefinition(Gdal.Str(Gdal.GDALGetProjectionRef(Handle)));
        }

        /// <summary>Reads the file as being in this projection, whatever it says itself. Nothing clears it.</summary>
        public void SetOverrideProjection(Projection projection)
        {
            _override = projection;
        }

        /// <summary>No-data value of each band (index 0 is band 1); NaN for a band without one.</summary>
        public double[] GetNoData()
        {
            int n = GetBandCount();
            var result = new double[n];
            for (int i = 0; i < n; i++)
            {
                int has;
                double v = Gdal.GDALGetRasterNoDataValue(Band(i + 1), out has);
                result[i] = has != 0 ? v : double.NaN;
            }
            return result;
        }

        /// <summary>The grid of the file: upper-left corner, cell size (x), rows and columns.</summary>
        public RasterDefinition GetNativeRaster()
        {
            double[] gt = GetGeoTransform();
            return new RasterDefinition(new Point(gt[0], gt[3]), Math.Abs(gt[1]), PixelsTall, PixelsWide);
        }

        /// <summary>The full extent in the file's own coordinates.</summary>
        public Corners GetFullNativeExtents()
        {
            double[] gt = GetGeoTransform();
            int w = PixelsWide, h = PixelsTall;
            var xs = new[] { gt[0], gt[0] + w * gt[1], gt[0] + h * gt[2], gt[0] + w * gt[1] + h * gt[2] };
            var ys = new[] { gt[3], gt[3] + w * gt[4], gt[3] + h * gt[5], gt[3] + w * gt[4] + h * gt[5] };
            return new Corners(ys.Max(), xs.Min(), xs.Max(), ys.Min());
        }

        public static Corners GetFullNativeExtents(string filename)
        {
            using (var r = new GDALRaster(filename)) return r.GetFullNativeExtents();
        }

        /// <summary>The full extent as a box in another projection.</summary>
        public Corners GetProjectedExtents(Projection projection)
        {
            return Projector.GetBoundingBox(GetFullNativeExtents(), GetProjection(), projection, 6);
        }

        /// <summary>Sub-dataset names (what GDAL opens) with their descriptions.</summary>
        public Dictionary<string, string> GetSubDatasets()
        {
            var md = Gdal.StrList(Gdal.GDALGetMetadata(Handle, "SUBDATASETS"));
            var names = new SortedDictionary<int, string>();
            var descs = new Dictionary<int, string>();
            foreach (var item in md)
            {
                int eq = item.IndexOf('=');
                if (eq < 0 || !item.StartsWith("SUBDATASET_", StringComparison.OrdinalIgnoreCase)) continue;
                string key = item.Substring(0, eq), val = item.Substring(eq + 1);
                string[] parts = key.Split('_');
                int idx;
                if (parts.Length < 3 || !int.TryParse(parts[1], out idx)) continue;
                if (parts[2].Equals("NAME", StringComparison.OrdinalIgnoreCase)) names[idx] = val;
                else if (parts[2].Equals("DESC", StringComparison.OrdinalIgnoreCase)) descs[idx] = val;
            }
            var result = new Dictionary<string, string>();
            foreach (var kv in names)
            {
                string d;
                result[kv.Value] = descs.TryGetValue(kv.Key, out d) ? d : "";
            }
            return result;
        }

        public Dictionary<string, string> GetMetadataDictionary(string domain)
        {
            return ToDictionary(Gdal.StrList(Gdal.GDALGetMetadata(Handle, NullIfEmpty(domain))));
        }

        public Dictionary<string, string> GetMetadataDictionary(int bandNumber, string domain)
        {
            return ToDictionary(Gdal.StrList(Gdal.GDALGetMetadata(Band(bandNumber), NullIfEmpty(domain))));
        }

        public string GetMetadataItem(string name, string domain)
        {
            return Gdal.Str(Gdal.GDALGetMetadataItem(Handle, name, NullIfEmpty(domain)));
        }

        /// <summary>The named item of every band, in band order (Nothing where a band lacks it).</summary>
        public string[] GetMetadataItemsFromEachBand(string name, string domain)
        {
            int n = GetBandCount();
            var result = new string[n];
            for (int i = 0; i < n; i++) result[i] = Gdal.Str(Gdal.GDALGetMetadataItem(Band(i + 1), name, NullIfEmpty(domain)));
            return result;
        }

        /// <summary>Sets a band's metadata item; GDAL keeps it with the file (in the VRT, or beside the file in .aux.xml) on close.</summary>
        public void SetMetadataItem(int bandNumber, string name, string value, string domain)
        {
            if (Gdal.GDALSetMetadataItem(Band(bandNumber), name, value, NullIfEmpty(domain)) > Gdal.CE_Warning)
                throw new InvalidOperationException("Could not set metadata " + name + ": " + Gdal.LastError());
        }

        /// <summary>The time of each band, from its metadata (see BandTimes); Date's default where none is found.</summary>
        public DateTime[] TryParseDatetimesPerBand()
        {
            return BandTimes.ValidTimes(this);
        }

        /// <summary>The units the file's metadata gives for its values, or "".</summary>
        public string TryParseUnits()
        {
            var sources = new List<Dictionary<string, string>>();
            if (GetBandCount() > 0) sources.Add(GetMetadataDictionary(1, ""));
            sources.Add(GetMetadataDictionary(""));
            foreach (var md in sources)
            {
                foreach (var kv in md)
                {
                    string k = kv.Key.ToLowerInvariant();
                    if (k == "units" || k == "unit" || k.EndsWith("#units") || k.EndsWith("#unit") || k == "grib_unit")
                    {
                        string v = kv.Value.Trim();
                        if (v.StartsWith("[") && v.EndsWith("]")) v = v.Substring(1, v.Length - 2).Trim();
                        if (v.Length > 0) return v;
                    }
                }
            }
            if (GetBandCount() > 0)
            {
                string unitType = Gdal.Str(GDALGetRasterUnitType(Band(1)));
                if (!string.IsNullOrEmpty(unitType)) return unitType;
            }
            return "";
        }

        [DllImport("libgdal.so.32")] private static extern IntPtr GDALGetRasterUnitType(IntPtr band);

        /// <summary>For a VRT, the file and band number that feed band bandNumber.</summary>
        public bool TryIdentifyVRTFileForBand(int bandNumber, ref string sourceFile, ref int sourceBand)
        {
            sourceFile = "";
            sourceBand = 0;
            if (!DriverShortName.Equals("VRT", StringComparison.OrdinalIgnoreCase) || !File.Exists(Filename)) return false;
            XDocument doc = XDocument.Load(Filename);
            string dir = Path.GetDirectoryName(Path.GetFullPath(Filename));
            var band = doc.Root.Elements("VRTRasterBand").FirstOrDefault(b => (string)b.Attribute("band") == bandNumber.ToString(CultureInfo.InvariantCulture));
            var src = band?.Elements().FirstOrDefault(e => e.Element("SourceFilename") != null);
            if (src == null) return false;
            sourceFile = SourcePath(src.Element("SourceFilename"), dir);
            int sb;
            sourceBand = int.TryParse((string)src.Element("SourceBand"), out sb) ? sb : 1;
            return true;
        }

        /// <summary>The colour table of a band as (red, green, blue, alpha) per entry; Nothing without one.</summary>
        public Tuple<byte, byte, byte, byte>[] GetColorMap(int bandNumber)
        {
            IntPtr ct = Gdal.GDALGetRasterColorTable(Band(bandNumber));
            if (ct == IntPtr.Zero) return null;
            int n = Gdal.GDALGetColorEntryCount(ct);
            var result = new Tuple<byte, byte, byte, byte>[n];
            for (int i = 0; i < n; i++)
            {
                var e = (GdalColorEntry)Marshal.PtrToStructure(Gdal.GDALGetColorEntry(ct, i), typeof(GdalColorEntry));
                result[i] = Tuple.Create(ClampByte(e.C1), ClampByte(e.C2), ClampByte(e.C3), ClampByte(e.C4));
            }
            return result;
        }

        private static byte ClampByte(short v) => (byte)Math.Max(0, Math.Min(255, (int)v));

        #region Reading

        /// <summary>Reads a whole band, row-major; values is (re)sized to fit.</summary>
        public void ReadBand<T>(int bandNumber, ref T[] values) where T : struct
        {
            int w = PixelsWide, h = PixelsTall;
            if (values == null || values.Length != (long)w * h) values = new T[(long)w * h];
            ReadBlock(Band(bandNumber), 0, 0, w, h, values, w, h);
        }

        /// <summary>Reads a window of a band onto a bufferWidth x bufferHeight grid, into values(x, y).</summary>
        public void ReadBand<T>(int bandNumber, int xOffset, int yOffset, int xSize, int ySize, int bufferWidth, int bufferHeight, T[,] values) where T : struct
        {
            var buf = new T[(long)bufferWidth * bufferHeight];
            ReadBlock(Band(bandNumber), xOffset, yOffset, xSize, ySize, buf, bufferWidth, bufferHeight);
            for (int y = 0; y < bufferHeight; y++)
                for (int x = 0; x < bufferWidth; x++)
                    values[x, y] = buf[(long)y * bufferWidth + x];
        }

        /// <summary>Every band (or those listed, 1-based) over the whole grid. fill is unused: the whole file is covered.</summary>
        public RasterData<T> ReadEntireRaster<T>(int[] bands, T fill) where T : struct
        {
            int w = PixelsWide, h = PixelsTall;
            var list = NewBandList<T>(bands);
            foreach (int b in Requested(bands))
            {
                var buf = new T[(long)w * h];
                ReadBlock(Band(b), 0, 0, w, h, buf, w, h);
                list[b - 1] = buf;
            }
            return new RasterData<T>(w, h, list, new PixelRange(0, 0, w, h));
        }

        /// <summary>All bands onto cols x rows cells over the box, in the file's own coordinates (nearest cell).</summary>
        public RasterData<T> ReadRasterSimple<T>(Corners box, int cols, int rows) where T : struct
        {
            return Warp<T>(null, box.Left, box.Right, box.Bottom, box.Top, cols, rows, null, "near", null);
        }

        /// <summary>
        /// All bands onto cols x rows cells over the box given in another projection, with the named resampling
        /// (fallbackMethod, a Raster.GROA_GROIK_ResampleMethod, when none is named).
        /// </summary>
        public RasterData<T> ReadRaster<T>(Projection projection, Corners box, int cols, int rows, string resampleMethod,
                                           int fallbackMethod) where T : struct
        {
            string method = string.IsNullOrEmpty(resampleMethod) ? Raster.Name((Raster.GROA_GROIK_ResampleMethod)fallbackMethod) : resampleMethod;
            return Warp<T>(projection, box.Left, box.Right, box.Bottom, box.Top, cols, rows, null, method, null);
        }

        /// <summary>
        /// One band onto cols x rows cells over the box given in another projection (Bands holds it at its own
        /// index). progress gets percentages and cancel can stop the warp; maxError is the warper's allowed error in
        /// pixels (-et); useOverviews lets GDAL read from overviews.
        /// </summary>
        public RasterData<T> ReadRaster<T>(Projection projection, Corners box, int bandNumber, int cols, int rows, string resampleMethod,
                                           Action<int> progress = null, Func<bool> cancel = null, double maxError = 0.125, bool useOverviews = true,
                                           Raster.GROA_GROIK_ResampleMethod fallbackMethod = Raster.GROA_GROIK_ResampleMethod.nearest) where T : struct
        {
            string method = string.IsNullOrEmpty(resampleMethod) ? Raster.Name(fallbackMethod) : resampleMethod;
            return Warp<T>(projection, box.Left, box.Right, box.Bottom, box.Top, cols, rows, new[] { bandNumber }, method, null,
                           progress, cancel, maxError, useOverviews);
        }

        /// <summary>The listed bands (all when Nothing) onto the grid, in the file's own coordinates; cells the file does not cover get fill.</summary>
        public RasterData<T> ReadRaster<T>(RasterDefinition grid, int[] bands, T fill) where T : struct
        {
            Extent e = grid.Extent;
            return Warp<T>(null, e.Left, e.Right, e.Bottom, e.Top, grid.Cols, grid.Rows, bands, "near", fill);
        }

        /// <summary>The listed bands (all when Nothing) warped onto a grid in another projection.</summary>
        public RasterData<T> ReadWarpedRaster<T>(Projection projection, RasterDefinition grid, int[] bands) where T : struct
        {
            Extent e = grid.Extent;
            return Warp<T>(projection, e.Left, e.Right, e.Bottom, e.Top, grid.Cols, grid.Rows, bands, "near", null);
        }

        /// <summary>All bands warped onto width x height cells over a box in another projection (bilinear).</summary>
        public RasterData<T> GetWarped<T>(Projection projection, Corners box, int width, int height) where T : struct
        {
            return Warp<T>(projection, box.Left, box.Right, box.Bottom, box.Top, width, height, null, "bilinear", null);
        }

        private List<T[]> NewBandList<T>(int[] bands)
        {
            var list = new List<T[]>();
            for (int i = 0; i < GetBandCount(); i++) list.Add(null);
            return list;
        }

        private IEnumerable<int> Requested(int[] bands)
        {
            return bands == null || bands.Length == 0 ? Enumerable.Range(1, GetBandCount()) : bands;
        }

        /// <summary>
        /// Runs GDAL's warper from this raster to an in-memory grid (target projection, or the file's own when
        /// Nothing) and reads the bands back. The valid region is the part of the grid the file's extent covers.
        /// </summary>
        private RasterData<T> Warp<T>(Projection target, double left, double right, double bottom, double top,
                                      int cols, int rows, int[] bands, string resample, T? fill,
                                      Action<int> progress = null, Func<bool> cancel = null, double maxError = 0.125, bool useOverviews = true) where T : struct
        {
            if (cols <= 0 || rows <= 0) throw new ArgumentException("The grid must have cells.");
            Projection source = GetProjection();
            bool reproject = target != null && target.HasSrs;
            if (reproject && !source.HasSrs) throw new InvalidOperationException("The raster has no projection to warp from: " + Filename);
            if (!GDALSetup.ResamplingMethodNames().Contains(resample)) resample = "near";

            var requested = Requested(bands).ToList();
            IntPtr src = Handle;
            IntPtr subset = IntPtr.Zero;
            IntPtr mem = IntPtr.Zero;
            try
            {
                if (bands != null && bands.Length > 0)
                {
                    // Only the asked-for bands are warped: a virtual subset of them goes to the warper.
                    var targs = new List<string> { "-of", "VRT" };
                    foreach (int b in requested) { targs.Add("-b"); targs.Add(b.ToString(CultureInfo.InvariantCulture)); }
                    subset = RunTranslate("", src, targs);
                    src = subset;
                }
                var args = new List<string>
                {
                    "-of", "MEM",
                    "-te", D(left), D(bottom), D(right), D(top),
                    "-ts", cols.ToString(CultureInfo.InvariantCulture), rows.ToString(CultureInfo.InvariantCulture),
                    "-r", resample,
                    "-wo", "INIT_DEST=NO_DATA"
                };
                if (_override != null && _override.HasSrs) { args.Add("-s_srs"); args.Add(_override.GetWKT()); }
                if (reproject) { args.Add("-t_srs"); args.Add(target.GetWKT()); }
                args.Add("-et"); args.Add(D(maxError));
                if (!useOverviews) { args.Add("-ovr"); args.Add("NONE"); }
                IntPtr opts = Gdal.GDALWarpAppOptionsNew(Gdal.Argv(args), IntPtr.Zero);
                if (opts == IntPtr.Zero) throw new InvalidOperationException("Bad warp options: " + Gdal.LastError());
                GdalProgressFunc cb = null;
                if (progress != null || cancel != null)
                {
                    cb = (complete, msg, data) =>
                    {
                        progress?.Invoke((int)(complete * 100));
                        return cancel != null && cancel() ? 0 : 1;
                    };
                    Gdal.GDALWarpAppOptionsSetProgress(opts, cb, IntPtr.Zero);
                }
                try
                {
                    int usage;
                    Gdal.CPLErrorReset();
                    mem = Gdal.GDALWarp("", IntPtr.Zero, 1, new[] { src }, opts, out usage);
                    GC.KeepAlive(cb);
                    if (mem == IntPtr.Zero) throw new InvalidOperationException("GDAL could not warp " + Filename + ": " + Gdal.LastError());
                }
                finally { Gdal.GDALWarpAppOptionsFree(opts); }

                // The part of the grid the file covers.
                Corners native = GetFullNativeExtents();
                if (reproject) native = Projector.GetBoundingBox(native, source, target, 6);
                double cw = (right - left) / cols, ch = (top - bottom) / rows;
                int c0 = Clamp((int)Math.Floor((native.Left - left) / cw + 1e-9), cols);
                int c1 = Clamp((int)Math.Ceiling((native.Right - left) / cw - 1e-9), cols);
                int r0 = Clamp((int)Math.Floor((top - native.Top) / ch + 1e-9), rows);
                int r1 = Clamp((int)Math.Ceiling((top - native.Bottom) / ch - 1e-9), rows);
                var valid = double.IsNaN(native.Left) ? new PixelRange(0, 0, 0, 0) : new PixelRange(c0, r0, Math.Max(c0, c1), Math.Max(r0, r1));

                var list = NewBandList<T>(bands);
                for (int i = 0; i < requested.Count; i++)
                {
                    var buf = new T[(long)cols * rows];
                    ReadBlock(Gdal.GDALGetRasterBand(mem, i + 1), 0, 0, cols, rows, buf, cols, rows);
                    if (fill.HasValue)
                    {
                        T f = fill.Value;
                        for (int r = 0; r < rows; r++)
                            for (int c = 0; c < cols; c++)
                                if (r < valid.Top || r >= valid.Bottom || c < valid.Left || c >= valid.Right) buf[(long)r * cols + c] = f;
                    }
                    list[requested[i] - 1] = buf;
                }
                return new RasterData<T>(cols, rows, list, valid);
            }
            finally
            {
                if (mem != IntPtr.Zero) Gdal.GDALClose(mem);
                if (subset != IntPtr.Zero) Gdal.GDALClose(subset);
            }
        }

        private static int Clamp(int v, int max) => Math.Max(0, Math.Min(max, v));
        private static string D(double v) => v.ToString("R", CultureInfo.InvariantCulture);

        internal static IntPtr RunTranslate(string dest, IntPtr src, List<string> args)
        {
            IntPtr opts = Gdal.GDALTranslateOptionsNew(Gdal.Argv(args), IntPtr.Zero);
            if (opts == IntPtr.Zero) throw new InvalidOperationException("Bad translate options: " + Gdal.LastError());
            try
            {
                int usage;
                Gdal.CPLErrorReset();
                IntPtr ds = Gdal.GDALTranslate(dest, src, opts, out usage);
                if (ds == IntPtr.Zero) throw new InvalidOperationException("GDAL translate failed: " + Gdal.LastError());
                return ds;
            }
            finally { Gdal.GDALTranslateOptionsFree(opts); }
        }

        private static void ReadBlock<T>(IntPtr band, int xOff, int yOff, int xSize, int ySize, T[] buffer, int bufX, int bufY) where T : struct
        {
            GCHandle pin = GCHandle.Alloc(buffer, GCHandleType.Pinned);
            try
            {
                Gdal.CPLErrorReset();
                int err = Gdal.GDALRasterIO(band, Gdal.GF_Read, xOff, yOff, xSize, ySize, pin.AddrOfPinnedObject(), bufX, bufY,
                                            Gdal.DataTypeOf(typeof(T)), 0, 0);
                if (err > Gdal.CE_Warning) throw new IOException("GDAL could not read the band: " + Gdal.LastError());
            }
            finally { pin.Free(); }
        }

        private static void WriteBand<T>(IntPtr band, T[] values, int width, int height) where T : struct
        {
            GCHandle pin = GCHandle.Alloc(values, GCHandleType.Pinned);
            try
            {
                int err = Gdal.GDALRasterIO(band, Gdal.GF_Write, 0, 0, width, height, pin.AddrOfPinnedObject(), width, height,
                                            Gdal.DataTypeOf(typeof(T)), 0, 0);
                if (err > Gdal.CE_Warning) throw new IOException("GDAL could not write the band: " + Gdal.LastError());
            }
            finally { pin.Free(); }
        }

        #endregion

        #region Files: validity, statistics, histograms, projection

        /// <summary>True when GDAL opens the file as a raster.</summary>
        public static bool IsValid(string filename)
        {
            GDALSetup.EnsureRegistered();
            IntPtr ds = Gdal.GDALOpenEx(filename, Gdal.GDAL_OF_RASTER, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            if (ds == IntPtr.Zero) return false;
            Gdal.GDALClose(ds);
            return true;
        }

        /// <summary>Statistics of band 1, computed (exactly, or from overviews when approxOK) if the file holds none.</summary>
        public static void GetStats(string filename, ref double min, ref double max, ref double mean, ref double stdDev, bool approxOK)
        {
            using (var r = new GDALRaster(filename))
            {
                double a, b, c, d;
                if (Gdal.GDALGetRasterStatistics(r.Band(1), approxOK ? 1 : 0, 1, out a, out b, out c, out d) > Gdal.CE_Warning)
                    throw new InvalidOperationException("GDAL could not compute statistics for " + filename + ": " + Gdal.LastError());
                min = a; max = b; mean = c; stdDev = d;
            }
        }

        /// <summary>Stores statistics for band 1 with the file.</summary>
        public static void SetStats(string filename, double min, double max, double mean, double stdDev)
        {
            using (var r = OpenForUpdate(filename))
            {
                if (Gdal.GDALSetRasterStatistics(r.Band(1), min, max, mean, stdDev) > Gdal.CE_Warning)
                    throw new InvalidOperationException("GDAL could not store statistics for " + filename + ": " + Gdal.LastError());
            }
        }

        /// <summary>The histogram stored with band 1 (no new one is computed); counts stays Nothing when there is none.</summary>
        public static void ReadCurrentHistogram(string filename, ref double min, ref double max, ref int[] counts, Action<int> progress)
        {
            using (var r = new GDALRaster(filename))
            {
                double a, b;
                int n;
                IntPtr hist;
                int err = Gdal.GDALGetDefaultHistogram(r.Band(1), out a, out b, out n, out hist, 0, IntPtr.Zero, IntPtr.Zero);
                if (err == Gdal.CE_None && hist != IntPtr.Zero && n > 0)
                {
                    counts = new int[n];
                    Marshal.Copy(hist, counts, 0, n);
                    min = a;
                    max = b;
                }
                if (hist != IntPtr.Zero) Gdal.VSIFree(hist);
                progress?.Invoke(100);
            }
        }

        /// <summary>Stores a histogram for band 1 with the file.</summary>
        public static void SetHistogram(string filename, double min, double max, int[] counts)
        {
            using (var r = OpenForUpdate(filename))
            {
                if (Gdal.GDALSetDefaultHistogram(r.Band(1), min, max, counts.Length, counts) > Gdal.CE_Warning)
                    throw new InvalidOperationException("GDAL could not store the histogram for " + filename + ": " + Gdal.LastError());
            }
        }

        /// <summary>Gives the target file the source file's projection.</summary>
        public static void TransferProjectionInformation(string sourceFilename, string targetFilename)
        {
            string wkt;
            using (var r = new GDALRaster(sourceFilename)) wkt = Gdal.Str(Gdal.GDALGetProjectionRef(r.Handle));
            Metadata.SetProjectionInfo(targetFilename, wkt ?? "");
        }

        internal static GDALRaster OpenForUpdate(string filename)
        {
            GDALSetup.EnsureRegistered();
            Gdal.CPLErrorReset();
            IntPtr ds = Gdal.GDALOpenEx(filename, Gdal.GDAL_OF_RASTER | Gdal.GDAL_OF_UPDATE, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            if (ds == IntPtr.Zero)
                throw new IOException("GDAL could not open " + filename + " for writing: " + Gdal.LastError());
            return new GDALRaster(ds, filename);
        }

        #endregion

        #region VRTs

        /// <summary>The files a VRT reads (each once, in order of first use).</summary>
        public static string[] GetVRTSources(string vrtFilename)
        {
            XDocument doc = XDocument.Load(vrtFilename);
            string dir = Path.GetDirectoryName(Path.GetFullPath(vrtFilename));
            var result = new List<string>();
            foreach (var sf in doc.Descendants("SourceFilename"))
            {
                string p = SourcePath(sf, dir);
                if (!result.Contains(p)) result.Add(p);
            }
            return result.ToArray();
        }

        private static string SourcePath(XElement sourceFilename, string vrtDir)
        {
            string p = sourceFilename.Value.Trim();
            if ((string)sourceFilename.Attribute("relativeToVRT") == "1") p = Path.GetFullPath(Path.Combine(vrtDir, p));
            return p;
        }

        /// <summary>
        /// Keeps the candidates that have the key raster's size, band data type and band count; matches gets them in
        /// order. Rasters are taken from the open collection when given, else opened.
        /// </summary>
        public static void FindMatchingFiles(string keyFile, IEnumerable<string> candidates, ref List<string> matches,
                                             GdalRasterCollection collection, global::Utility.Progress.ProgressReporter progress)
        {
            var result = new List<string>();
            var list = candidates.ToList();
            Func<string, Tuple<int, int, int, int>> signature = name =>
            {
                GDALRaster open;
                if (collection != null && collection.Rasters.TryGetValue(name, out open)) return Signature(open);
                using (var r = new GDALRaster(name)) return Signature(r);
            };
            var key = signature(keyFile);
            for (int i = 0; i < list.Count; i++)
            {
                try
                {
                    if (signature(list[i]).Equals(key)) result.Add(list[i]);
                    else progress?.ReportMessage("Not matching " + keyFile + ": " + list[i]);
                }
                catch (Exception ex)
                {
                    progress?.ReportWarning("Could not open " + list[i] + ": " + ex.Message);
                }
                progress?.ReportProgress((int)(100.0 * (i + 1) / list.Count));
            }
            matches = result;
        }

        private static Tuple<int, int, int, int> Signature(GDALRaster r)
        {
            int type = r.GetBandCount() > 0 ? Gdal.GDALGetRasterDataType(r.Band(1)) : 0;
            return Tuple.Create(r.PixelsWide, r.PixelsTall, type, r.GetBandCount());
        }

        /// <summary>A VRT holding every band of every file, in file order then band order.</summary>
        public static void BuildMultibandVRT(List<string> files, string vrtFilename)
        {
            var bands = new List<Tuple<BandIdentifier, DateTime>>();
            foreach (string f in files)
            {
                int n;
                using (var r = new GDALRaster(f)) n = r.GetBandCount();
                for (int b = 1; b <= n; b++) bands.Add(Tuple.Create(new BandIdentifier(new DatasetIdentifier(f), b), default(DateTime)));
            }
            BuildMultibandVRT(bands, vrtFilename, null, null, null);
        }

        /// <summary>
        /// A VRT with one band per entry, taken from the given dataset band; a set date goes to the band's
        /// "Timestamp" item, a given description to the band's description. Failures go to progress as errors.
        /// </summary>
        public static void BuildMultibandVRT(List<Tuple<BandIdentifier, DateTime>> bands, string vrtFilename, IList<string> descriptions,
                                             GdalRasterCollection collection, global::Utility.Progress.ProgressReporter progress)
        {
            try
            {
                if (bands == null || bands.Count == 0) throw new ArgumentException("No bands to put in the VRT.");
                string first = bands[0].Item1.Dataset.ConnectionString;
                GDALRaster key;
                bool close = false;
                if (collection == null || !collection.Rasters.TryGetValue(first, out key)) { key = new GDALRaster(first); close = true; }
                XElement root;
                try
                {
                    double[] gt = key.GetGeoTransform();
                    root = new XElement("VRTDataset",
                        new XAttribute("rasterXSize", key.PixelsWide), new XAttribute("rasterYSize", key.PixelsTall));
                    string wkt = Gdal.Str(Gdal.GDALGetProjectionRef(key.Handle));
                    if (!string.IsNullOrEmpty(wkt)) root.Add(new XElement("SRS", wkt));
                    root.Add(new XElement("GeoTransform", string.Join(", ", gt.Select(v => v.ToString("R", CultureInfo.InvariantCulture)))));
                }
                finally { if (close) key.Dispose(); }

                for (int i = 0; i < bands.Count; i++)
                {
                    var id = bands[i].Item1;
                    string conn = id.Dataset.ConnectionString;
                    GDALRaster r;
                    bool closeR = false;
                    if (collection == null || !collection.Rasters.TryGetValue(conn, out r)) { r = new GDALRaster(conn); closeR = true; }
                    try
                    {
                        IntPtr band = r.Band(id.BandIndex);
                        int type = Gdal.GDALGetRasterDataType(band);
                        int hasNd;
                        double nd = Gdal.GDALGetRasterNoDataValue(band, out hasNd);
                        var vb = new XElement("VRTRasterBand",
                            new XAttribute("dataType", Gdal.Str(GDALGetDataTypeName(type))),
                            new XAttribute("band", i + 1));
                        if (descriptions != null && i < descriptions.Count && !string.IsNullOrEmpty(descriptions[i]))
                            vb.Add(new XElement("Description", descriptions[i]));
                        if (bands[i].Item2 != default(DateTime))
                            vb.Add(new XElement("Metadata", new XElement("MDI", new XAttribute("key", "Timestamp"),
                                bands[i].Item2.ToString("ddMMMyyyy HH:mm:ss", CultureInfo.InvariantCulture))));
                        if (hasNd != 0) vb.Add(new XElement("NoDataValue", nd.ToString("R", CultureInfo.InvariantCulture)));
                        var source = new XElement(hasNd != 0 ? "ComplexSource" : "SimpleSource",
                            new XElement("SourceFilename", new XAttribute("relativeToVRT", "0"), conn),
                            new XElement("SourceBand", id.BandIndex),
                            new XElement("SrcRect", new XAttribute("xOff", 0), new XAttribute("yOff", 0),
                                new XAttribute("xSize", r.PixelsWide), new XAttribute("ySize", r.PixelsTall)),
                            new XElement("DstRect", new XAttribute("xOff", 0), new XAttribute("yOff", 0),
                                new XAttribute("xSize", r.PixelsWide), new XAttribute("ySize", r.PixelsTall)));
                        if (hasNd != 0) source.Add(new XElement("NODATA", nd.ToString("R", CultureInfo.InvariantCulture)));
                        vb.Add(source);
                        root.Add(vb);
                    }
                    finally { if (closeR) r.Dispose(); }
                    progress?.ReportProgress((int)(100.0 * (i + 1) / bands.Count));
                }
                new XDocument(root).Save(vrtFilename);
            }
            catch (Exception ex)
            {
                if (progress == null) throw;
                progress.ReportError("Could not build " + vrtFilename + ": " + ex.Message);
            }
        }

        [DllImport("libgdal.so.32")] private static extern IntPtr GDALGetDataTypeName(int type);

        #endregion

        public void Dispose()
        {
            if (_ds != IntPtr.Zero)
            {
                Gdal.GDALClose(_ds);
                _ds = IntPtr.Zero;
            }
        }

        private static string NullIfEmpty(string s) => string.IsNullOrEmpty(s) ? null : s;

        private static Dictionary<string, string> ToDictionary(List<string> items)
        {
            var d = new Dictionary<string, string>();
            foreach (var item in items)
            {
                int eq = item.IndexOf('=');
                if (eq < 0) d[item] = "";
                else d[item.Substring(0, eq)] = item.Substring(eq + 1);
            }
            return d;
        }
    }
}
