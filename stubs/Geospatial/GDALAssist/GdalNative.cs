// Stand-in for the outside Geospatial library, written from its callers: the calls into GDAL's C API
// (Debian's libgdal.so.32) that the GDALAssist stand-ins use for files, projections and warps.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace Geospatial.GDALAssist
{
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    internal delegate int GdalProgressFunc(double complete, IntPtr message, IntPtr data);

    [StructLayout(LayoutKind.Sequential)]
    internal struct OgrEnvelope
    {
        public double MinX, MaxX, MinY, MaxY;
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct GdalColorEntry
    {
        public short C1, C2, C3, C4;
    }

    /// <summary>P/Invoke declarations onto libgdal (GDAL 3.x C API).</summary>
    internal static class Gdal
    {
        private const string Lib = "libgdal.so.32";

        // GDALDataType
        public const int GDT_Unknown = 0, GDT_Byte = 1, GDT_UInt16 = 2, GDT_Int16 = 3, GDT_UInt32 = 4, GDT_Int32 = 5,
                         GDT_Float32 = 6, GDT_Float64 = 7;
        public const int GA_ReadOnly = 0, GA_Update = 1;
        public const int GF_Read = 0, GF_Write = 1;
        public const uint GDAL_OF_UPDATE = 0x01, GDAL_OF_RASTER = 0x02, GDAL_OF_VECTOR = 0x04, GDAL_OF_VERBOSE_ERROR = 0x40;
        public const int CE_None = 0, CE_Warning = 2;

        // ---- core / CPL ----
        [DllImport(Lib)] public static extern void GDALAllRegister();
        [DllImport(Lib)] public static extern int GDALGetDriverCount();
        [DllImport(Lib)] public static extern IntPtr GDALVersionInfo(string request);
        [DllImport(Lib)] public static extern void CPLSetConfigOption(string key, string value);
        [DllImport(Lib)] public static extern IntPtr CPLGetLastErrorMsg();
        [DllImport(Lib)] public static extern void CPLErrorReset();
        [DllImport(Lib)] public static extern void VSIFree(IntPtr p);

        // ---- datasets ----
        [DllImport(Lib)] public static extern IntPtr GDALOpen(string name, int access);
        [DllImport(Lib)] public static extern IntPtr GDALOpenEx(string name, uint flags, IntPtr drivers, IntPtr openOptions, IntPtr siblings);
        [DllImport(Lib)] public static extern void GDALClose(IntPtr ds);
        [DllImport(Lib)] public static extern void GDALFlushCache(IntPtr ds);
        [DllImport(Lib)] public static extern int GDALGetRasterXSize(IntPtr ds);
        [DllImport(Lib)] public static extern int GDALGetRasterYSize(IntPtr ds);
        [DllImport(Lib)] public static extern int GDALGetRasterCount(IntPtr ds);
        [DllImport(Lib)] public static extern IntPtr GDALGetRasterBand(IntPtr ds, int band);
        [DllImport(Lib)] public static extern int GDALGetGeoTransform(IntPtr ds, [Out] double[] gt);
        [DllImport(Lib)] public static extern int GDALSetGeoTransform(IntPtr ds, double[] gt);
        [DllImport(Lib)] public static extern IntPtr GDALGetProjectionRef(IntPtr ds);
        [DllImport(Lib)] public static extern int GDALSetProjection(IntPtr ds, string wkt);
        [DllImport(Lib)] public static extern IntPtr GDALGetDatasetDriver(IntPtr ds);
        [DllImport(Lib)] public static extern IntPtr GDALGetDriverShortName(IntPtr drv);
        [DllImport(Lib)] public static extern IntPtr GDALGetDriverLongName(IntPtr drv);
        [DllImport(Lib)] public static extern IntPtr GDALGetDriverByName(string name);
        [DllImport(Lib)] public static extern IntPtr GDALCreate(IntPtr drv, string name, int x, int y, int bands, int type, string[] options);
        [DllImport(Lib)] public static extern IntPtr GDALCreateCopy(IntPtr drv, string name, IntPtr src, int strict, string[] options, IntPtr progress, IntPtr data);
        [DllImport(Lib)] public static extern IntPtr GDALGetMetadata(IntPtr obj, string domain);
        [DllImport(Lib)] public static extern IntPtr GDALGetMetadataItem(IntPtr obj, string name, string domain);
        [DllImport(Lib)] public static extern int GDALSetMetadataItem(IntPtr obj, string name, string value, string domain);
        [DllImport(Lib)] public static extern IntPtr GDALGetFileList(IntPtr ds);
        [DllImport(Lib)] public static extern void CSLDestroy(IntPtr list);

        // ---- bands ----
        [DllImport(Lib)] public static extern double GDALGetRasterNoDataValue(IntPtr band, out int hasNoData);
        [DllImport(Lib)] public static extern int GDALSetRasterNoDataValue(IntPtr band, double value);
        [DllImport(Lib)] public static extern int GDALGetRasterDataType(IntPtr band);
        [DllImport(Lib)] public static extern int GDALRasterIO(IntPtr band, int rw, int xOff, int yOff, int xSize, int ySize,
                                                               IntPtr buffer, int bufX, int bufY, int bufType, int pixelSpace, int lineSpace);
        [DllImport(Lib)] public static extern int GDALGetRasterStatistics(IntPtr band, int approxOK, int force,
                                                                          out double min, out double max, out double mean, out double std);
        [DllImport(Lib)] public static extern int GDALSetRasterStatistics(IntPtr band, double min, double max, double mean, double std);
        [DllImport(Lib)] public static extern int GDALGetDefaultHistogram(IntPtr band, out double min, out double max, out int buckets,
                                                                          out IntPtr histogram, int force, IntPtr progress, IntPtr data);
        [DllImport(Lib)] public static extern int GDALSetDefaultHistogram(IntPtr band, double min, double max, int buckets, int[] histogram);
        [DllImport(Lib)] public static extern IntPtr GDALGetRasterColorTable(IntPtr band);
        [DllImport(Lib)] public static extern int GDALGetColorEntryCount(IntPtr table);
        [DllImport(Lib)] public static extern IntPtr GDALGetColorEntry(IntPtr table, int index);
        [DllImport(Lib)] public static extern int GDALBuildOverviews(IntPtr ds, string resampling, int nOverviews, int[] overviews,
                                                                     int nBands, int[] bands, GdalProgressFunc progress, IntPtr data);

        // ---- utilities (gdal_utils.h) ----
        [DllImport(Lib)] public static extern IntPtr GDALWarpAppOptionsNew(string[] argv, IntPtr binary);
        [DllImport(Lib)] public static extern void GDALWarpAppOptionsFree(IntPtr o);
        [DllImport(Lib)] public static extern void GDALWarpAppOptionsSetProgress(IntPtr o, GdalProgressFunc progress, IntPtr data);
        [DllImport(Lib)] public static extern IntPtr GDALWarp(string dest, IntPtr dstDS, int nSrc, IntPtr[] srcDS, IntPtr options, out int usageError);
        [DllImport(Lib)] public static extern IntPtr GDALTranslateOptionsNew(string[] argv, IntPtr binary);
        [DllImport(Lib)] public static extern void GDALTranslateOptionsFree(IntPtr o);
        [DllImport(Lib)] public static extern void GDALTranslateOptionsSetProgress(IntPtr o, GdalProgressFunc progress, IntPtr data);
        [DllImport(Lib)] public static extern IntPtr GDALTranslate(string dest, IntPtr src, IntPtr options, out int usageError);
        [DllImport(Lib)] public static extern IntPtr GDALBuildVRTOptionsNew(string[] argv, IntPtr binary);
        [DllImport(Lib)] public static extern void GDALBuildVRTOptionsFree(IntPtr o);
        [DllImport(Lib)] public static extern void GDALBuildVRTOptionsSetProgress(IntPtr o, GdalProgressFunc progress, IntPtr data);
        [DllImport(Lib)] public static extern IntPtr GDALBuildVRT(string dest, int nSrc, IntPtr[] srcDS, string[] srcNames, IntPtr options, out int usageError);
        [DllImport(Lib)] public static extern IntPtr GDALInfoOptionsNew(string[] argv, IntPtr binary);
        [DllImport(Lib)] public static extern void GDALInfoOptionsFree(IntPtr o);
        [DllImport(Lib)] public static extern IntPtr GDALInfo(IntPtr ds, IntPtr options);
        [DllImport(Lib)] public static extern IntPtr GDALRasterizeOptionsNew(string[] argv, IntPtr binary);
        [DllImport(Lib)] public static extern void GDALRasterizeOptionsFree(IntPtr o);
        [DllImport(Lib)] public static extern void GDALRasterizeOptionsSetProgress(IntPtr o, GdalProgressFunc progress, IntPtr data);
        [DllImport(Lib)] public static extern IntPtr GDALRasterize(string dest, IntPtr dstDS, IntPtr srcDS, IntPtr options, out int usageError);

        // ---- OSR ----
        [DllImport(Lib)] public static extern IntPtr OSRNewSpatialReference(string wkt);
        [DllImport(Lib)] public static extern void OSRDestroySpatialReference(IntPtr srs);
        [DllImport(Lib)] public static extern IntPtr OSRClone(IntPtr srs);
        [DllImport(Lib)] public static extern int OSRSetFromUserInput(IntPtr srs, string definition);
        [DllImport(Lib)] public static extern int OSRImportFromEPSG(IntPtr srs, int code);
        [DllImport(Lib)] public static extern int OSRImportFromProj4(IntPtr srs, string proj4);
        [DllImport(Lib)] public static extern int OSRImportFromESRI(IntPtr srs, string[] lines);
        [DllImport(Lib)] public static extern int OSRExportToWkt(IntPtr srs, out IntPtr wkt);
        [DllImport(Lib)] public static extern int OSRExportToWktEx(IntPtr srs, out IntPtr wkt, string[] options);
        [DllImport(Lib)] public static extern int OSRIsSame(IntPtr a, IntPtr b);
        [DllImport(Lib)] public static extern int OSRValidate(IntPtr srs);
        [DllImport(Lib)] public static extern IntPtr OSRGetName(IntPtr srs);
        [DllImport(Lib)] public static extern int OSRIsProjected(IntPtr srs);
        [DllImport(Lib)] public static extern int OSRIsGeographic(IntPtr srs);
        [DllImport(Lib)] public static extern void OSRSetAxisMappingStrategy(IntPtr srs, int strategy);
        [DllImport(Lib)] public static extern IntPtr OCTNewCoordinateTransformation(IntPtr src, IntPtr dst);
        [DllImport(Lib)] public static extern void OCTDestroyCoordinateTransformation(IntPtr ct);
        [DllImport(Lib)] public static extern int OCTTransformEx(IntPtr ct, int count, [In, Out] double[] x, [In, Out] double[] y,
                                                                 [In, Out] double[] z, [Out] int[] success);

        // ---- OGR ----
        [DllImport(Lib)] public static extern int GDALDatasetGetLayerCount(IntPtr ds);
        [DllImport(Lib)] public static extern IntPtr GDALDatasetGetLayer(IntPtr ds, int i);
        [DllImport(Lib)] public static extern IntPtr GDALDatasetGetLayerByName(IntPtr ds, string name);
        [DllImport(Lib)] public static extern IntPtr GDALDatasetCreateLayer(IntPtr ds, string name, IntPtr srs, int geomType, string[] options);
        [DllImport(Lib)] public static extern IntPtr OGR_L_GetName(IntPtr layer);
        [DllImport(Lib)] public static extern long OGR_L_GetFeatureCount(IntPtr layer, int force);
        [DllImport(Lib)] public static extern int OGR_L_GetExtent(IntPtr layer, out OgrEnvelope env, int force);
        [DllImport(Lib)] public static extern IntPtr OGR_L_GetSpatialRef(IntPtr layer);
        [DllImport(Lib)] public static extern int OGR_L_GetGeomType(IntPtr layer);
        [DllImport(Lib)] public static extern IntPtr OGR_L_GetLayerDefn(IntPtr layer);
        [DllImport(Lib)] public static extern void OGR_L_ResetReading(IntPtr layer);
        [DllImport(Lib)] public static extern IntPtr OGR_L_GetNextFeature(IntPtr layer);
        [DllImport(Lib)] public static extern int OGR_L_CreateField(IntPtr layer, IntPtr field, int approxOK);
        [DllImport(Lib)] public static extern int OGR_L_CreateFeature(IntPtr layer, IntPtr feature);
        [DllImport(Lib)] public static extern int OGR_L_FindFieldIndex(IntPtr layer, string name, int exactMatch);
        [DllImport(Lib)] public static extern int OGR_FD_GetFieldCount(IntPtr defn);
        [DllImport(Lib)] public static extern IntPtr OGR_FD_GetFieldDefn(IntPtr defn, int i);
        [DllImport(Lib)] public static extern IntPtr OGR_Fld_Create(string name, int type);
        [DllImport(Lib)] public static extern void OGR_Fld_Destroy(IntPtr field);
        [DllImport(Lib)] public static extern IntPtr OGR_Fld_GetNameRef(IntPtr field);
        [DllImport(Lib)] public static extern int OGR_Fld_GetType(IntPtr field);
        [DllImport(Lib)] public static extern IntPtr OGR_GetFieldTypeName(int type);
        [DllImport(Lib)] public static extern IntPtr OGRGeometryTypeToName(int type);
        [DllImport(Lib)] public static extern IntPtr OGR_F_Create(IntPtr defn);
        [DllImport(Lib)] public static extern void OGR_F_Destroy(IntPtr feature);
        [DllImport(Lib)] public static extern IntPtr OGR_F_GetGeometryRef(IntPtr feature);
        [DllImport(Lib)] public static extern int OGR_F_IsFieldSetAndNotNull(IntPtr feature, int i);
        [DllImport(Lib)] public static extern IntPtr OGR_F_GetFieldAsString(IntPtr feature, int i);
        [DllImport(Lib)] public static extern double OGR_F_GetFieldAsDouble(IntPtr feature, int i);
        [DllImport(Lib)] public static extern void OGR_F_SetFieldInteger(IntPtr feature, int i, int value);
        [DllImport(Lib)] public static extern void OGR_F_SetFieldString(IntPtr feature, int i, string value);
        [DllImport(Lib)] public static extern void OGR_F_SetFieldBinary(IntPtr feature, int i, int bytes, byte[] data);
        [DllImport(Lib)] public static extern IntPtr OGR_G_Clone(IntPtr geom);
        [DllImport(Lib)] public static extern void OGR_G_DestroyGeometry(IntPtr geom);
        [DllImport(Lib)] public static extern int OGR_G_Transform(IntPtr geom, IntPtr ct);
        [DllImport(Lib)] public static extern IntPtr OGR_G_ExportToKML(IntPtr geom, string altitudeMode);

        // ---- helpers ----
        public static string Str(IntPtr p) => p == IntPtr.Zero ? null : PtrToUtf8(p);

        public static string PtrToUtf8(IntPtr p)
        {
            int len = 0;
            while (Marshal.ReadByte(p, len) != 0) len++;
            var bytes = new byte[len];
            Marshal.Copy(p, bytes, 0, len);
            return Encoding.UTF8.GetString(bytes);
        }

        /// <summary>Reads and frees a string GDAL allocated for the caller.</summary>
        public static string TakeStr(IntPtr p)
        {
            if (p == IntPtr.Zero) return null;
            try { return PtrToUtf8(p); } finally { VSIFree(p); }
        }

        /// <summary>Reads a NULL-terminated char** list (not freed).</summary>
        public static List<string> StrList(IntPtr list)
        {
            var result = new List<string>();
            if (list == IntPtr.Zero) return result;
            for (int i = 0; ; i++)
            {
                IntPtr s = Marshal.ReadIntPtr(list, i * IntPtr.Size);
                if (s == IntPtr.Zero) break;
                result.Add(PtrToUtf8(s));
            }
            return result;
        }

        /// <summary>A string array GDAL reads as char**: NULL-terminated.</summary>
        public static string[] Argv(IEnumerable<string> args)
        {
            var l = new List<string>(args);
            l.Add(null);
            return l.ToArray();
        }

        public static string LastError()
        {
            string msg = Str(CPLGetLastErrorMsg());
            return string.IsNullOrEmpty(msg) ? "GDAL reported an error." : msg;
        }

        public static int DataTypeOf(Type t)
        {
            if (t == typeof(byte)) return GDT_Byte;
            if (t == typeof(ushort)) return GDT_UInt16;
            if (t == typeof(short)) return GDT_Int16;
            if (t == typeof(uint)) return GDT_UInt32;
            if (t == typeof(int)) return GDT_Int32;
            if (t == typeof(float)) return GDT_Float32;
            if (t == typeof(double)) return GDT_Float64;
            throw new NotSupportedException("No GDAL data type for " + t.Name);
        }

        /// <summary>
        /// Only the seven plain numeric GDAL types are mapped back to a .NET type; GDAL's complex
        /// types (CInt16, CFloat32 and the like) and any other code give null here.
        /// </summary>
        public static Type TypeOf(int gdalType)
        {
            switch (gdalType)
            {
                case GDT_Byte: return typeof(byte);
                case GDT_UInt16: return typeof(ushort);
                case GDT_Int16: return typeof(short);
                case GDT_UInt32: return typeof(uint);
                case GDT_Int32: return typeof(int);
                case GDT_Float32: return typeof(float);
                case GDT_Float64: return typeof(double);
                default: return null;
            }
        }

        /// <summary>Splits a command line the way a shell would for GDAL's utility options (double quotes group).</summary>
        public static List<string> SplitArgs(string commandLine)
        {
            var args = new List<string>();
            if (string.IsNullOrEmpty(commandLine)) return args;
            var cur = new StringBuilder();
            bool inQuotes = false, any = false;
            foreach (char c in commandLine)
            {
                if (c == '"') { inQuotes = !inQuotes; any = true; }
                else if (char.IsWhiteSpace(c) && !inQuotes)
                {
                    if (any) { args.Add(cur.ToString()); cur.Clear(); any = false; }
                }
                else { cur.Append(c); any = true; }
            }
            if (any) args.Add(cur.ToString());
            return args;
        }
    }
}
