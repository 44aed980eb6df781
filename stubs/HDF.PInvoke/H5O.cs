// Stand-in for the outside library HDF.PInvoke: object functions (H5O), written from the callers in H5Assist,
// as DllImport onto Debian's libhdf5 (libhdf5_serial.so.103). info_t follows the HDF5 1.10 H5O_info_t layout.
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    public sealed class H5O
    {
        public enum type_t { UNKNOWN = -1, GROUP = 0, DATASET = 1, NAMED_DATATYPE = 2, NTYPES = 3 }

        [StructLayout(LayoutKind.Sequential)]
        public struct hdr_info_t
        {
            public uint version;
            public uint nmesgs;
            public uint nchunks;
            public uint flags;
            public ulong space_total;
            public ulong space_meta;
            public ulong space_mesg;
            public ulong space_free;
            public ulong mesg_present;
            public ulong mesg_shared;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct info_t
        {
            public ulong fileno;
            public ulong addr;
            public type_t type;
            public uint rc;
            public long atime;
            public long mtime;
            public long ctime;
            public long btime;
            public ulong num_attrs;
            public hdr_info_t hdr;
            public ulong meta_size_obj_index_size;
            public ulong meta_size_obj_heap_size;
            public ulong meta_size_attr_index_size;
            public ulong meta_size_attr_heap_size;
        }

        [DllImport(Native.Lib, EntryPoint = "H5Oopen")]
        public static extern long open(long loc_id, string name, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Oclose")]
        public static extern int close(long object_id);

        [DllImport(Native.Lib, EntryPoint = "H5Ocopy")]
        public static extern int copy(long src_loc_id, string src_name, long dst_loc_id, string dst_name, long ocpypl_id = 0, long lcpl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Oget_info1")]
        public static extern int get_info(long loc_id, ref info_t oinfo);

        [DllImport(Native.Lib, EntryPoint = "H5Oget_info_by_name1")]
        public static extern int get_info_by_name(long loc_id, string name, ref info_t oinfo, long lapl_id = 0);
    }
}
