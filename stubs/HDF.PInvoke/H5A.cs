// Stand-in for the outside library HDF.PInvoke: attribute functions (H5A), written from the callers in H5Assist,
// as DllImport onto Debian's libhdf5 (libhdf5_serial.so.103).
using System;
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    public sealed class H5A
    {
        [DllImport(Native.Lib, EntryPoint = "H5Acreate2")]
        public static extern long create(long loc_id, string attr_name, long type_id, long space_id, long acpl_id = 0, long aapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Aopen")]
        public static extern long open(long obj_id, string attr_name, long aapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Aopen_by_name")]
        public static extern long open_by_name(long loc_id, string obj_name, string attr_name, long aapl_id = 0, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Aclose")]
        public static extern int close(long attr_id);

        [DllImport(Native.Lib, EntryPoint = "H5Adelete")]
        public static extern int delete(long loc_id, string name);

        [DllImport(Native.Lib, EntryPoint = "H5Aexists")]
        public static extern int exists(long obj_id, string attr_name);

        [DllImport(Native.Lib, EntryPoint = "H5Aexists_by_name")]
        public static extern int exists_by_name(long obj_id, string obj_name, string attr_name, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Aget_name_by_idx")]
        public static extern IntPtr get_name_by_idx(long loc_id, byte[] obj_name, H5.index_t idx_type, H5.iter_order_t order,
            ulong n, [In, Out] byte[] name, IntPtr size, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Aget_space")]
        public static extern long get_space(long attr_id);

        [DllImport(Native.Lib, EntryPoint = "H5Aget_type")]
        public static extern long get_type(long attr_id);

        [DllImport(Native.Lib, EntryPoint = "H5Aread")]
        public static extern int read(long attr_id, long type_id, IntPtr buf);

        [DllImport(Native.Lib, EntryPoint = "H5Awrite")]
        public static extern int write(long attr_id, long mem_type_id, IntPtr buf);
    }
}
