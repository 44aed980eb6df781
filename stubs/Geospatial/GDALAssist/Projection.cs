// Stand-in for the outside Geospatial library, written from its callers: spatial reference systems
// read and written through GDAL's OSR (libgdal.so.32) — ESRI .prj files, WKT, EPSG codes, PROJ strings.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Result of checking a spatial reference. The code names each state in several ways; names of one
    /// state share one value.
    /// </summary>
    public enum SRSValidation
    {
        /// <summary>The text is a complete, named spatial reference.</summary>
        Success = 0, Valid = 0, Complete = 0, SRS_VALID_DATA = 0,
        /// <summary>GDAL reads the WKT, but the system carries no name.</summary>
        NameMissing = 1, WKTOnly = 1,
        /// <summary>No spatial reference was given (no file, empty text).</summary>
        NoSRS = 2, NoProjection = 2, NoSRSIsOkay = 2, SRS_NO_DATA_NO_DATA_FIELDS = 2,
        /// <summary>Text was given, but GDAL cannot read a spatial reference from it.</summary>
        Bad = 3, Invalid = 3
    }

    /// <summary>Spatial references that need no file.</summary>
    public enum WellKnownProjections
    {
        /// <summary>Geographic WGS 84 (EPSG:4326), longitude/latitude in degrees.</summary>
        WGS84 = 4326
    }

    /// <summary>A spatial reference system, held as the WKT GDAL makes of its source definition.</summary>
    public class Projection
    {
        private string _wkt;
        private SRSValidation _validation;

        /// <summary>
        /// When True (the default) coordinate transformations are built once and shared process-wide;
        /// callers that transform on many threads at once turn it off to get one transformation per call.
        /// </summary>
        public static bool UseGlobalStaticSRSList { get; set; } = true;

        /// <summary>Where the definition came from (file name, WKT, EPSG code or PROJ string).</summary>
        public string Source { get; protected set; }

        protected Projection() { }

        /// <summary>Reads any definition GDAL understands (WKT, ESRI WKT, PROJ string, "EPSG:n").</summary>
        protected void Load(Func<IntPtr, int> import, bool textGiven)
        {
            GDALSetup.EnsureRegistered();
            _wkt = null;
            if (!textGiven) { _validation = SRSValidation.NoSRS; return; }
            IntPtr h = Gdal.OSRNewSpatialReference(null);
            try
            {
                Gdal.CPLErrorReset();
                if (import(h) != 0) { _validation = SRSValidation.Bad; return; }
                IntPtr p;
                if (Gdal.OSRExportToWkt(h, out p) != 0) { _validation = SRSValidation.Bad; Gdal.VSIFree(p); return; }
                _wkt = Gdal.TakeStr(p);
                if (string.IsNullOrEmpty(_wkt)) { _validation = SRSValidation.Bad; _wkt = null; return; }
                string name = Gdal.Str(Gdal.OSRGetName(h));
                _validation = string.IsNullOrWhiteSpace(name) || name.Equals("unknown", StringComparison.OrdinalIgnoreCase)
                              || name.Equals("unnamed", StringComparison.OrdinalIgnoreCase)
                    ? SRSValidation.NameMissing : SRSValidation.Success;
            }
            finally { Gdal.OSRDestroySpatialReference(h); }
        }

        /// <summary>Builds a projection from a definition of any kind GDAL accepts; null or empty gives no SRS.</summary>
        internal static Projection FromDefinition(string definition)
        {
            var p = new Projection { Source = definition };
            p.Load(h => Gdal.OSRSetFromUserInput(h, definition), !string.IsNullOrWhiteSpace(definition));
            return p;
        }

        /// <summary>Reads the spatial reference in a file (.prj in ESRI or OGC WKT, or any text GDAL reads).</summary>
        public static Projection FromFile(string filename)
        {
            return new ESRIProjection(filename);
        }

        public static implicit operator Projection(WellKnownProjections known)
        {
            return new EPSGProjection((int)known);
        }

        /// <summary>The WKT of this system, or "" when there is none.</summary>
        public string GetWKT() => _wkt ?? "";

        public SRSValidation IsValid() => _validation;

        /// <summary>Writes the system as an ESRI .prj file.</summary>
        public void ExportEsri(string filename)
        {
            if (_wkt == null) throw new InvalidOperationException("There is no valid projection to export.");
            IntPtr h = CreateHandle();
            try
            {
                IntPtr p;
                if (Gdal.OSRExportToWktEx(h, out p, Gdal.Argv(new[] { "FORMAT=WKT1_ESRI" })) != 0)
                {
                    Gdal.VSIFree(p);
                    throw new InvalidOperationException("Could not write the projection as ESRI WKT: " + Gdal.LastError());
                }
                File.WriteAllText(filename, Gdal.TakeStr(p));
            }
            finally { Gdal.OSRDestroySpatialReference(h); }
        }

        /// <summary>True when GDAL finds both systems the same.</summary>
        public bool IsEqual(Projection other)
        {
            if (other is null) return false;
            if (ReferenceEquals(this, other)) return true;
            if (_wkt == null || other._wkt == null) return _wkt == null && other._wkt == null;
            if (_wkt == other._wkt) return true;
            IntPtr a = CreateHandle(), b = other.CreateHandle();
            try { return Gdal.OSRIsSame(a, b) != 0; }
            finally { Gdal.OSRDestroySpatialReference(a); Gdal.OSRDestroySpatialReference(b); }
        }

        public override bool Equals(object obj) => IsEqual(obj as Projection);

        // Systems GDAL finds the same may have different WKT, so no finer hash is possible.
        public override int GetHashCode() => _wkt == null ? 0 : 1;

        public override string ToString() => GetWKT();

        /// <summary>A new OSR handle for this system, with x = easting/longitude order. The caller destroys it.</summary>
        internal IntPtr CreateHandle()
        {
            if (_wkt == null) throw new InvalidOperationException("The projection is not valid: " + (Source ?? ""));
            GDALSetup.EnsureRegistered();
            IntPtr h = Gdal.OSRNewSpatialReference(_wkt);
            if (h == IntPtr.Zero) throw new InvalidOperationException("GDAL could not read the projection: " + Gdal.LastError());
            Gdal.OSRSetAxisMappingStrategy(h, 0); // OAMS_TRADITIONAL_GIS_ORDER
            return h;
        }

        internal bool HasSrs => _wkt != null;
    }

    /// <summary>A projection read from an ESRI .prj file.</summary>
    public class ESRIProjection : Projection
    {
        public string Filename { get; }

        public ESRIProjection(string filename)
        {
            Filename = filename;
            Source = filename;
            string text = !string.IsNullOrEmpty(filename) && File.Exists(filename) ? File.ReadAllText(filename) : null;
            Load(h =>
            {
                // ESRI WKT first, then anything else GDAL reads (OGC WKT, PROJ strings).
                string[] lines = text.Replace("\r", "").Split('\n');
                if (Gdal.OSRImportFromESRI(h, Gdal.Argv(lines)) == 0) return 0;
                return Gdal.OSRSetFromUserInput(h, text.Trim());
            }, !string.IsNullOrWhiteSpace(text));
        }
    }

    /// <summary>A projection given as WKT text.</summary>
    public class WKTProjection : Projection
    {
        public WKTProjection(string wkt)
        {
            Source = wkt;
            Load(h => Gdal.OSRSetFromUserInput(h, wkt.Trim()), !string.IsNullOrWhiteSpace(wkt));
        }
    }

    /// <summary>A projection given by its EPSG code (900913 is read as the web mercator it names).</summary>
    public class EPSGProjection : Projection
    {
        public int Code { get; }

        public EPSGProjection(int epsg)
        {
            Code = epsg;
            Source = "EPSG:" + epsg;
            Load(h => Gdal.OSRSetFromUserInput(h, epsg == 900913 ? "EPSG:3857" : "EPSG:" + epsg), true);
        }
    }

    /// <summary>A projection given as a PROJ string.</summary>
    public class Proj4Projection : Projection
    {
        public Proj4Projection(string proj4)
        {
            Source = proj4;
            Load(h => Gdal.OSRImportFromProj4(h, proj4.Trim()), !string.IsNullOrWhiteSpace(proj4));
        }
    }
}
