// Stand-in for the outside library HDF.PInvoke: property lists (H5P), written from the callers in H5Assist,
// as DllImport onto Debian's libhdf5 (libhdf5_serial.so.103). The class ids are read from the loaded library.
using System;
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    public sealed class H5P
    {
        public const long DEFAULT = 0;

        public static readonly long FILE_ACCESS = Native.Global("H5P_CLS_FILE_ACCESS_ID_g");
        public static readonly long DATASET_CREATE = Native.Global("H5P_CLS_DATASET_CREATE_ID_g");
        public static readonly long DATASET_ACCESS = Native.Global("H5P_CLS_DATASET_ACCESS_ID_g");

        [DllImport(Native.Lib, EntryPoint = "H5Pcreate")]
        public static extern long create(long cls_id);

        [DllImport(Native.Lib, EntryPoint = "H5Pclose")]
        public static extern int close(long plist);

        [DllImport(Native.Lib, EntryPoint = "H5Pset_fapl_core")]
        public static extern int set_fapl_core(long fapl_id, IntPtr increment, uint backing_store);

        [DllImport(Native.Lib, EntryPoint = "H5Pset_cache")]
        public static extern int set_cache(long plist_id, int mdc_nelmts, IntPtr rdcc_nslots, IntPtr rdcc_nbytes, double rdcc_w0);

        [DllImport(Native.Lib, EntryPoint = "H5Pget_cache")]
        public static extern int get_cache(long plist_id, ref int mdc_nelmts, ref IntPtr rdcc_nslots, ref IntPtr rdcc_nbytes, ref double rdcc_w0);

        [DllImport(Native.Lib, EntryPoint = "H5Pset_chunk_cache")]
        public static extern int set_chunk_cache(long dapl_id, IntPtr rdcc_nslots, IntPtr rdcc_nbytes, double rdcc_w0);

        [DllImport(Native.Lib, EntryPoint = "H5Pset_chunk")]
        public static extern int set_chunk(long plist_id, int ndims, ulong[] dims);

        [DllImport(Native.Lib, EntryPoint = "H5Pget_layout")]
        private static extern int get_layout(long plist_id);

        [DllImport(Native.Lib, EntryPoint = "H5Pget_chunk")]
        private static extern int H5Pget_chunk(long plist_id, int max_ndims, [In, Out] ulong[] dims);

        /// <summary>Fills the chunk shape; throws for a dataset that isn't chunked (layout other than H5D_CHUNKED, 2).</summary>
        public static int get_chunk(long plist_id, int max_ndims, ulong[] dims)
        {
            // Unlike HDF.PInvoke's get_chunk, which calls H5Pget_chunk directly and returns a
            // negative value when the layout is not chunked, this stub checks H5Pget_layout first
            // and throws InvalidOperationException, and it throws the same way when H5Pget_layout
            // itself fails and returns a negative value.
            if (get_layout(plist_id) != 2)
                throw new InvalidOperationException("H5Pget_chunk: not a chunked storage layout");
            return H5Pget_chunk(plist_id, max_ndims, dims);
        }

        [DllImport(Native.Lib, EntryPoint = "H5Pset_deflate")]
        public static extern int set_deflate(long plist_id, uint level);
    }
}
