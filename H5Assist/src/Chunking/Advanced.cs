using System;
using HDF.PInvoke;

namespace H5Assist.Chunking
{
    /// <summary>
    /// Direct chunk I/O: reads and writes a chunk's stored (filtered) bytes without the filter pipeline.
    /// </summary>
    public static class Advanced
    {
        /// <summary>
        /// Reads the stored bytes of the chunk whose first element is at offset; filterMask receives the
        /// filters that were skipped for it.
        /// </summary>
        public static int read_chunk(long datasetId, long dxplId, ulong[] offset, ref uint filterMask, IntPtr buffer)
        {
            return H5DO.read_chunk(datasetId, dxplId, offset, ref filterMask, buffer);
        }

        /// <summary>
        /// Writes already filtered (compressed) bytes as the chunk whose first element is at offset.
        /// </summary>
        public static int write_chunk(long datasetId, long dxplId, uint filterMask, ulong[] offset, IntPtr size, IntPtr buffer)
        {
            return H5DO.write_chunk(datasetId, dxplId, filterMask, offset, size, buffer);
        }

        public static class Adler32
        {
            /// <summary>
            /// The Adler-32 checksum of length bytes from offset, most significant byte first (the zlib trailer).
            /// </summary>
            public static unsafe byte[] ComputeAdler32(byte* buffer, int offset, int length)
            {
                const uint mod = 65521;
                uint a = 1, b = 0;
                int i = offset, end = offset + length;
                while (i < end)
                {
                    // 5552 bytes is the most that can be summed before the 32-bit sums must be reduced.
                    int blockEnd = Math.Min(end, i + 5552);
                    for (; i < blockEnd; i++)
                    {
                        a += buffer[i];
                        b += a;
                    }
                    a %= mod;
                    b %= mod;
                }
                uint sum = (b << 16) | a;
                return new[] { (byte)(sum >> 24), (byte)(sum >> 16), (byte)(sum >> 8), (byte)sum };
            }
        }
    }
}
