// Stand-in for the outside library HDF.PInvoke: datatypes (H5T), written from the callers in H5Assist,
// as DllImport onto Debian's libhdf5 (libhdf5_serial.so.103). The predefined type ids are read from the loaded library.
using System;
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    public sealed class H5T
    {
        public enum class_t { NO_CLASS = -1, INTEGER = 0, FLOAT = 1, TIME = 2, STRING = 3, BITFIELD = 4, OPAQUE = 5, COMPOUND = 6, REFERENCE = 7, ENUM = 8, VLEN = 9, ARRAY = 10, NCLASSES = 11 }

        public enum sign_t { ERROR = -1, NONE = 0, SGN = 1, NSGN = 2 }

        public enum direction_t { DEFAULT = 0, ASCEND = 1, DESCEND = 2 }

        /// <summary>
        /// Each id is read once, during type initialization, and then kept, so a missing library or
        /// symbol surfaces as a TypeInitializationException. HDF.PInvoke instead exposes these as
        /// properties that read the library's global on each access.
        /// </summary>
        public static readonly long NATIVE_INT8 = Native.Global("H5T_NATIVE_INT8_g");
        public static readonly long NATIVE_UINT8 = Native.Global("H5T_NATIVE_UINT8_g");
        public static readonly long NATIVE_INT16 = Native.Global("H5T_NATIVE_INT16_g");
        public static readonly long NATIVE_UINT16 = Native.Global("H5T_NATIVE_UINT16_g");
        public static readonly long NATIVE_INT32 = Native.Global("H5T_NATIVE_INT32_g");
        public static readonly long NATIVE_UINT32 = Native.Global("H5T_NATIVE_UINT32_g");
        public static readonly long NATIVE_INT64 = Native.Global("H5T_NATIVE_INT64_g");
        public static readonly long NATIVE_UINT64 = Native.Global("H5T_NATIVE_UINT64_g");
        public static readonly long NATIVE_FLOAT = Native.Global("H5T_NATIVE_FLOAT_g");
        public static readonly long NATIVE_DOUBLE = Native.Global("H5T_NATIVE_DOUBLE_g");
        public static readonly long NATIVE_HBOOL = Native.Global("H5T_NATIVE_HBOOL_g");
        public static readonly long C_S1 = Native.Global("H5T_C_S1_g");

        [DllImport(Native.Lib, EntryPoint = "H5Tcopy")]
        public static extern long copy(long type_id);

        [DllImport(Native.Lib, EntryPoint = "H5Tcreate")]
        public static extern long create(class_t type, IntPtr size);

        [DllImport(Native.Lib, EntryPoint = "H5Tclose")]
        public static extern int close(long type_id);

        [DllImport(Native.Lib, EntryPoint = "H5Tget_size")]
        public static extern IntPtr get_size(long type_id);

        [DllImport(Native.Lib, EntryPoint = "H5Tset_size")]
        public static extern int set_size(long type_id, IntPtr size);

        [DllImport(Native.Lib, EntryPoint = "H5Tget_class")]
        public static extern class_t get_class(long type_id);

        [DllImport(Native.Lib, EntryPoint = "H5Tget_sign")]
        public static extern sign_t get_sign(long type_id);

        [DllImport(Native.Lib, EntryPoint = "H5Tget_precision")]
        public static extern IntPtr get_precision(long type_id);

        [DllImport(Native.Lib, EntryPoint = "H5Tset_precision")]
        public static extern int set_precision(long type_id, IntPtr prec);

        [DllImport(Native.Lib, EntryPoint = "H5Tget_native_type")]
        public static extern long get_native_type(long type_id, direction_t direction);

        [DllImport(Native.Lib, EntryPoint = "H5Tinsert")]
        public static extern int insert(long parent_id, string name, IntPtr offset, long member_id);

        [DllImport(Native.Lib, EntryPoint = "H5Tget_nmembers")]
        public static extern int get_nmembers(long type_id);

        /// <summary>Returns a library-allocated name, to be freed with H5.free_memory.</summary>
        [DllImport(Native.Lib, EntryPoint = "H5Tget_member_name")]
        public static extern IntPtr get_member_name(long type_id, uint membno);

        [DllImport(Native.Lib, EntryPoint = "H5Tget_member_offset")]
        public static extern IntPtr get_member_offset(long type_id, uint membno);

        [DllImport(Native.Lib, EntryPoint = "H5Tget_member_type")]
        public static extern long get_member_type(long type_id, uint membno);
    }
}
