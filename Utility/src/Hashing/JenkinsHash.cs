/*
 * Computes a non-cryptographic 32-bit hash over a raw byte buffer, processed in 12-byte blocks
 * with a final mix of the remaining tail.
 */
using System;

namespace Utility.Hashing
{
    /// <summary>
    /// A Jenkins hash is not a crypto hash - only for if you need a fast
    /// hash for a table.
    /// </summary>
    public static class JenkinsHash
    {
        /// <summary>
        /// Gives the table size and matching mask for n index bits. Example: n = 10 gives 1024 and
        /// 1023, for reducing a hash to a slot with &amp;.
        /// </summary>
        static int HashSize(int n)
        {
            return 1 << n;
        }

        static int HashMask(int n)
        {
            return HashSize(n) - 1;
        }

        /// <summary>
        /// Subtract, xor and shift rounds over three uint words; the arithmetic wraps modulo 2^32.
        /// </summary>
        static void Mix(ref uint a, ref uint b, ref uint c)
        {
            a -= b; a -= c; a ^= c >> 13;
            b -= c; b -= a; b ^= a << 8;
            c -= a; c -= b; c ^= b >> 13;
            a -= b; a -= c; a ^= c >> 12;
            b -= c; b -= a; b ^= a << 16;
            c -= a; c -= b; c ^= b >> 5;
            a -= b; a -= c; a ^= c >> 3;
            b -= c; b -= a; b ^= a << 10;
            c -= a; c -= b; c ^= b >> 15;
        }
        /// <summary>
        /// k must point to at least kLen readable bytes. Each 12-byte block is read little-endian
        /// into a, b and c and mixed. The total length is added to c before the tail, which is why
        /// tail bytes fill c only from bit 8 upward. Example: 13 bytes give one block, then case 1
        /// adds the last byte to a.
        /// </summary>
        public static unsafe uint Hash(byte* k, int kLen, UInt32 initVal)
        {
            uint a, b, c, len;

            len = (uint)(kLen);
            a = b = 0x9e3779b9U;
            c = initVal;

            while (kLen >= 12)
            {

                a += k[0] + ((uint)(k[1]) << 8) + ((uint)(k[2]) << 16) + ((uint)(k[3]) << 24);
                b += k[4] + ((uint)(k[5]) << 8) + ((uint)(k[6]) << 16) + ((uint)(k[7]) << 24);
                c += k[8] + ((uint)(k[9]) << 8) + ((uint)(k[10]) << 16) + ((uint)(k[11]) << 24);
                Mix(ref a, ref b, ref c);
                k += 12; kLen -= 12;
            }

            c += len;
            // Cases fall through downward by goto, so a tail of n bytes adds bytes n-1 down to 0.
            switch (kLen)
            {
                case 11: c += ((uint)(k[10])) << 24; goto case 10;
                case 10: c += ((uint)(k[9])) << 16; goto case 9;
                case 9: c += ((uint)(k[8])) << 8; goto case 8;
                case 8: b += ((uint)(k[7])) << 24; goto case 7;
                case 7: b += ((uint)(k[6])) << 16; goto case 6;
                case 6: b += ((uint)(k[5])) << 8; goto case 5;
                case 5: b += k[4]; goto case 4;
                case 4: a += ((uint)(k[3])) << 24; goto case 3;
                case 3: a += ((uint)(k[2])) << 16; goto case 2;
                case 2: a += ((uint)(k[1])) << 8; goto case 1;
                case 1: a += k[0]; break;
                default: break;
            }
            Mix(ref a, ref b, ref c);
            return c;
        }
    }
}
