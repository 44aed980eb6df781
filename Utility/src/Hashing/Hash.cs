/*
 * Collects byte buffers from strings and primitive arrays and hashes their concatenation with
 * SHA-256, returning either bytes or lowercase hex. Static helpers compare byte arrays and combine
 * object hash codes. Buffers persist until Clear, so repeated HashBytes calls cover everything
 * added so far.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Threading;

namespace Utility.Hashing
{
    public class Hash
    {
        List<byte[]> _buffers;
        /// <summary>
        /// Keeps one encoder per thread. ASCIIEncoding replaces characters outside ASCII with '?',
        /// so strings that differ only in those characters hash alike.
        /// </summary>
        static ThreadLocal<ASCIIEncoding> _encoders = new ThreadLocal<ASCIIEncoding>(() => new ASCIIEncoding());

        public Hash()
        {
            _buffers = new List<byte[]>();
        }
        public static bool HashEquals(byte[] hash1, byte[] hash2)
        {
            if (hash1 == null || hash2 == null)
            {
                return false;
            }
            if (hash1.Length != hash2.Length)
            {
                return false;
            }
            for (int i = 0; i < hash1.Length; i++)
            {
                if (hash1[i] != hash2[i])
                {
                    return false;
                }
            }
            return true;
        }
        /// <summary>
        /// Folds hash codes as result*31 + code, starting from 17, and wraps on overflow in the
        /// default unchecked context. Example: Combine(1, 2) gives 17*31+1 = 528, then 528*31+2 =
        /// 16370. A null input throws NullReferenceException.
        /// </summary>
        public static int Combine(params object[] hashInputs)
        {
            int result = 17;
            for (int i = 0; i < hashInputs.Length; ++i)
            {
                result = (result * 31) + hashInputs[i].GetHashCode();
            }
            return result;
        }
        public static int Combine<T>(T[] hashInputs)
        {
            int result = 17;
            for (int i = 0; i < hashInputs.Length; ++i)
            {
                result = (result * 31) + hashInputs[i].GetHashCode();
            }
            return result;
        }
        /// <summary>
        /// Buffer.ByteLength accepts only arrays of primitive element types and throws
        /// ArgumentException for others.
        /// </summary>
        public void Add<T>(T[] buf) where T: struct
        {
            var bytes = new byte[System.Buffer.ByteLength(buf)];
            System.Buffer.BlockCopy(buf, 0, bytes, 0, bytes.Length);
            _buffers.Add(bytes);
        }
        public void Add(string str)
        {
            var enc = _encoders.Value;
            _buffers.Add(enc.GetBytes(str));
        }
        public void Clear()
        {
            _buffers.Clear();
        }
        /// <summary>
        /// Boundaries between added buffers are not recorded, so Add("ab") followed by Add("c")
        /// hashes the same as Add("abc"). GetBuffer, limited to the stream's Length, hashes the
        /// written bytes without copying them.
        /// </summary>
        public byte[] HashBytes()
        {
            using (var ms = new MemoryStream())
            {
            foreach (var b in _buffers)
            {
                ms.Write(b, 0, b.Length);
            }
            if (Environment.OSVersion.Version.Major >= 6)
            {
                using (var cryptoTransformSHA1 = new SHA256CryptoServiceProvider())
                return cryptoTransformSHA1.ComputeHash(ms.GetBuffer(), 0, (int)ms.Length);
            }
            else
            {
                using (var cryptoTransformSHA1 = new SHA256Managed())
                return cryptoTransformSHA1.ComputeHash(ms.GetBuffer(), 0, (int)ms.Length);
            }
            }
        }
        public string HashString()
        {
            var hash = HashBytes();
            return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant();
        }
    }
}
