// Stand-in for the outside library HDF.PInvoke: file functions (H5F), written from the callers in H5Assist,
// as DllImport onto Debian's libhdf5 (libhdf5_serial.so.103).
using System.Runtime.InteropServices;

namespace HDF.PInvoke
{
    public sealed class H5F
    {
        public const uint ACC_RDONLY = 0x0000;
        public const uint ACC_RDWR = 0x0001;
        public const uint ACC_TRUNC = 0x0002;
        public const uint ACC_SWMR_READ = 0x0040;

        public enum scope_t { LOCAL = 0, GLOBAL = 1 }

        [DllImport(Native.Lib, EntryPoint = "H5Fcreate")]
        public static extern long create(string filename, uint flags, long create_plist = 0, long access_plist = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Fopen")]
        public static extern long open(string filename, uint flags, long plist = 0);

        [DllImport(Native.Lib, EntryPoint = "H5Fclose")]
        public static extern int close(long file_id);

        [DllImport(Native.Lib, EntryPoint = "H5Fflush")]
        public static extern int flush(long object_id, scope_t scope);

        [DllImport(Native.Lib, EntryPoint = "H5Fget_access_plist")]
        public static extern long get_access_plist(long file_id);

        [DllImport(Native.Lib, EntryPoint = "H5Fis_hdf5")]
        public static extern int is_hdf5(string filename);
    }
}
