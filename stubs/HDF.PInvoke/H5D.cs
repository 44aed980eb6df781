// Stand-in for the outside library HDF.PInvoke: dataset functions (H5D, H5DO), written from the callers in
// H5Assist, as DllImport onto Debian's libhdf5 (libhdf5_serial.so.103).
using System;
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    public sealed class H5D
    {
        [DllImport(Native.Lib, EntryPoint = "H5Dcreate2")]
        public static extern long create(long loc_id, string name, long type_id, long space_id, long lcpl_id = 0, long dcpl_id = 0, long dapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Dopen2")]
        public static extern long open(long loc_id, string name, long dapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Dclose")]
        public static extern int close(long dset_id);

        [DllImport(Native.Lib, EntryPoint = "H5Dget_space")]
        public static extern long get_space(long dset_id);

        [DllImport(Native.Lib, EntryPoint = "H5Dget_type")]
        public static extern long get_type(long dset_id);

        [DllImport(Native.Lib, EntryPoint = "H5Dget_create_plist")]
        public static extern long get_create_plist(long dset_id);

        [DllImport(Native.Lib, EntryPoint = "H5Dread")]
        public static extern int read(long dset_id, long mem_type_id, long mem_space_id, long file_space_id, long plist_id, IntPtr buf);

        [DllImport(Native.Lib, EntryPoint = "H5Dwrite")]
        public static extern int write(long dset_id, long mem_type_id, long mem_space_id, long file_space_id, long plist_id, IntPtr buf);

        [DllImport(Native.Lib, EntryPoint = "H5Dset_extent")]
        public static extern int set_extent(long dset_id, ulong[] size);

        [DllImport(Native.Lib, EntryPoint = "H5Dget_chunk_storage_size")]
        public static extern int get_chunk_storage_size(long dset_id, ulong[] offset, ref ulong chunk_bytes);

        [DllImport(Native.Lib, EntryPoint = "H5Dget_chunk_storage_size")]
        public static extern unsafe int get_chunk_storage_size(long dset_id, ulong* offset, ref ulong chunk_bytes);
    }

    /// <summary>Direct chunk access (HDF5 1.10 has these in the main library as H5Dwrite_chunk / H5Dread_chunk).</summary>
    public sealed class H5DO
    {
        [DllImport(Native.Lib, EntryPoint = "H5Dwrite_chunk")]
        public static extern int write_chunk(long dset_id, long dxpl_id, uint filter_mask, ref ulong offset, IntPtr data_size, IntPtr buf);

        [DllImport(Native.Lib, EntryPoint = "H5Dwrite_chunk")]
        public static extern int write_chunk(long dset_id, long dxpl_id, uint filter_mask, ulong[] offset, IntPtr data_size, IntPtr buf);

        [DllImport(Native.Lib, EntryPoint = "H5Dread_chunk")]
        public static extern int read_chunk(long dset_id, long dxpl_id, ulong[] offset, ref uint filter_mask, IntPtr buf);
    }
}
