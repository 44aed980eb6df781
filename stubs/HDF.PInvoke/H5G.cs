// Stand-in for the outside library HDF.PInvoke: group functions (H5G), written from the callers in H5Assist,
// as DllImport onto Debian's libhdf5 (libhdf5_serial.so.103).
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    public sealed class H5G
    {
        public enum storage_type_t { UNKNOWN = -1, SYMBOL_TABLE = 0, COMPACT = 1, DENSE = 2 }

        [StructLayout(LayoutKind.Sequential)]
        public struct info_t
        {
            public storage_type_t storage_type;
            public ulong nlinks;
            public long max_corder;
            [MarshalAs(UnmanagedType.U1)] public bool mounted;
        }

        [DllImport(Native.Lib, EntryPoint = "H5Gcreate2")]
        public static extern long create(long loc_id, string name, long lcpl_id = 0, long gcpl_id = 0, long gapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Gopen2")]
        public static extern long open(long loc_id, string name, long gapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Gclose")]
        public static extern int close(long group_id);

        [DllImport(Native.Lib, EntryPoint = "H5Gget_info")]
        public static extern int get_info(long loc_id, ref info_t ginfo);
    }
}
