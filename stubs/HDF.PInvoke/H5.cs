// Stand-in for the outside library HDF.PInvoke (the names that H5Assist calls), written from its callers.
// Every function is a DllImport onto Debian's libhdf5 (libhdf5_serial.so.103, HDF5 1.10); the library's
// global ids (H5T.NATIVE_*, H5P class ids ...) are read from the loaded library after H5open.
using System;
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    /// <summary>Name of the native library and the reader of its exported global ids.</summary>
    internal static class Native
    {
        internal const string Lib = "libhdf5_serial.so.103";

        [DllImport("libdl.so.2")]
        private static extern IntPtr dlopen(string fileName, int flags);

        [DllImport("libdl.so.2")]
        private static extern IntPtr dlsym(IntPtr handle, string symbol);

        private const int RTLD_NOW = 2;
        private static IntPtr _handle;

        /// <summary>Reads an hid_t global such as H5T_NATIVE_INT_g; the library is initialized first.</summary>
        internal static long Global(string symbol)
        {
            H5.open();
            if (_handle == IntPtr.Zero)
                _handle = dlopen(Lib, RTLD_NOW);
            IntPtr address = dlsym(_handle, symbol);
            if (address == IntPtr.Zero)
                throw new EntryPointNotFoundException(symbol + " not found in " + Lib);
            return Marshal.ReadInt64(address);
        }
    }

    public sealed class H5
    {
        public enum index_t { UNKNOWN = -1, NAME = 0, CRT_ORDER = 1, N = 2 }

        public enum iter_order_t { UNKNOWN = -1, INC = 0, DEC = 1, NATIVE = 2, N = 3 }

        [DllImport(Native.Lib, EntryPoint = "H5open")]
        public static extern int open();

        [DllImport(Native.Lib, EntryPoint = "H5free_memory")]
        public static extern int free_memory(IntPtr mem);
    }
}
