// Stand-in for the outside library HDF.PInvoke: link functions (H5L), written from the callers in H5Assist,
// as DllImport onto Debian's libhdf5 (libhdf5_serial.so.103).
using System;
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    public sealed class H5L
    {
        public enum type_t { ERROR = -1, HARD = 0, SOFT = 1, EXTERNAL = 64, MAX = 255 }

        [StructLayout(LayoutKind.Explicit)]
        public struct union_t
        {
            [FieldOffset(0)] public ulong address;
            [FieldOffset(0)] public IntPtr val_size;
        }

        [StructLayout(LayoutKind.Sequential)]
        public struct info_t
        {
            public type_t type;
            [MarshalAs(UnmanagedType.U1)] public bool corder_valid;
            public long corder;
            /// <summary>
            /// The character set is a plain int here, where HDF.PInvoke types it as the H5T.cset_t
            /// enum. Both occupy the same four bytes, so the struct layout does not change.
            /// </summary>
            public int cset;
            public union_t u;
        }

        [DllImport(Native.Lib, EntryPoint = "H5Lcreate_external")]
        public static extern int create_external(string file_name, string obj_name, long link_loc_id, string link_name, long lcpl_id = 0, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Ldelete")]
        public static extern int delete(long loc_id, string name, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Lexists")]
        public static extern int exists(long loc_id, string name, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Lget_info")]
        public static extern int get_info(long loc_id, string name, ref info_t linfo, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Lget_val")]
        public static extern int get_val(long loc_id, string name, IntPtr buf, IntPtr size, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Lget_name_by_idx")]
        public static extern IntPtr get_name_by_idx(long loc_id, string group_name, H5.index_t idx_type, H5.iter_order_t order,
            ulong n, [In, Out] byte[] name, IntPtr size, long lapl_id = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Lmove")]
        public static extern int move(long src_loc, string src_name, long dst_loc, string dst_name, long lcpl_id = 0, long lapl_id = 0);
    }
}
