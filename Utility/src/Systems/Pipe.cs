/*
 * Serializes values through BinaryReader and BinaryWriter in a length-prefixed format, and opens
 * the named-pipe streams they can wrap. Arrays go as an Int32 element count followed by raw
 * element bytes; bool arrays become one byte per element and DateTime arrays become Int64 values,
 * both routed back through the generic array methods. Strings are ASCII byte arrays in the same
 * framing, and string lists add a leading count. No type tags or shapes are sent, so both ends
 * must call matching methods in the same order.
 */
using System;
using System.IO;
using System.IO.Pipes;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using Utility.Extensions;

namespace Utility.Systems
{
    public static class Pipe
    {

        /// <summary>
        /// For example, FormatArgs("ReadHDF5", "p1") gives "-c=ReadHDF5 -n=p1"; the values are
        /// inserted as given, without quoting.
        /// </summary>
        public static string FormatArgs(string command, string pipeName)
        {
            return "-c=" + command + " -n=" + pipeName;
        }

        /// <summary>
        /// Reads an array off a pipe.
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        public static T[] ReadArray<T>(BinaryReader reader) where T : struct
        {
            // bool and DateTime are handled before any count is read because their branches call
            // ReadArray again, and that nested call reads the count itself.
            if (typeof(T) == typeof(bool))
                return (T[])(object)ReadArrayBool(reader);

            if (typeof(T) == typeof(DateTime))
                return (object)(from l in ReadArray<long>(reader) select DateTime.FromBinary(l)).ToArray() as T[];

            // WriteArray sends 0 for both null and empty arrays, so either one reads back as an
            // empty array, never null.
            int lenArr = reader.ReadInt32();
            if (lenArr == 0)
                return new T[0];
            if (lenArr < 0)
                throw new InvalidDataException("Array length read from the pipe is negative.");

            // The product is taken as a long so that it cannot wrap. For example, 600,000,000
            // elements of 8 bytes give 4.8 billion bytes, which is over int.MaxValue and is
            // rejected.
            int numOfBytesInT = BinaryReaderWriterExtensions.BytesPerElement<T>();
            long byteCount = (long)lenArr * numOfBytesInT;
            if (byteCount > int.MaxValue)
                throw new InvalidDataException("Array length read from the pipe is too large.");

            byte[] buffer = ReadExactBytes(reader, (int)byteCount);
            T[] newArray = new T[lenArr];
            // BlockCopy copies raw bytes into the typed array, so the element layout is whatever
            // the writer's BlockCopy produced. It accepts only arrays of primitive types, so other
            // structs fail here.
            Buffer.BlockCopy(buffer, 0, newArray, 0, buffer.Length);
            return newArray;
        }

        /// <summary>
        /// Gathers exactly count bytes in chunks of at most 81920. The buffer grows only as data
        /// actually arrives, instead of being sized from the claimed length up front.
        /// </summary>
        private static byte[] ReadExactBytes(BinaryReader reader, int count)
        {
            const int chunkSize = 81920;
            using (var ms = new MemoryStream())
            {
                int remaining = count;
                while (remaining > 0)
                {
                    // ReadBytes can return fewer bytes than asked near the end of the stream, so
                    // the loop keeps going. An empty chunk means the stream has ended before count
                    // bytes arrived.
                    byte[] chunk = reader.ReadBytes(System.Math.Min(remaining, chunkSize));
                    if (chunk.Length == 0)
                        throw new EndOfStreamException();
                    ms.Write(chunk, 0, chunk.Length);
                    remaining -= chunk.Length;
                }
                return ms.ToArray();
            }
        }


        /// <summary>
        /// Reads an array of type bool off a pipe.
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        public static bool[] ReadArrayBool(BinaryReader reader)
        {
            // The wire format is a byte array, which matches WriteArrayBool.
            byte[] arr = ReadArray<byte>(reader);
            if (arr == null)
                return new bool[0];

            bool[] retArr = new bool[arr.Length];

            for (int n = 0; n < retArr.Length; n++)
            {
                // Any non-zero byte counts as true, so bytes 0, 1, 7 read back as false, true,
                // true.
                if (arr[n] > 0)
                    retArr[n] = true;
                else
                    retArr[n] = false;
            }

            return retArr;
        }

        /// <summary>
        /// Writes an array to a pipe so that the receiving pipe may read it.
        /// </summary>
        /// <param name="writer"></param>
        /// <param name="arr"></param>
        public static void WriteArray<T>(BinaryWriter writer, T[] arr) where T : struct
        {
            // Null and empty arrays are both sent as a bare count of 0, which is why ReadArray
            // cannot tell them apart.
            if (arr == null || arr.Length == 0)
            {
                writer.Write(0);
                writer.Flush();
                return;
            }

            // This check comes after the empty check, so an empty bool array never reaches
            // WriteArrayBool.
            if (typeof(T) == typeof(bool))
            {
                WriteArrayBool(writer, (bool[])(object)arr);
                return;
            }

            // ToBinary keeps the DateTime Kind inside the long, and ReadArray undoes it with
            // FromBinary.
            if (typeof(T) == typeof(DateTime))
            {
                WriteArray<long>(writer, (from dt in ((object)arr as DateTime[]) select dt.ToBinary()).ToArray());
                return;
            }

            int lenArr = arr.Length;
            writer.Write(lenArr);

            int numOfBytesInT = BinaryReaderWriterExtensions.BytesPerElement<T>();

            // The payload is the element size times the count; for example, 3 elements of 8 bytes
            // give the count 3 followed by 24 bytes.
            byte[] bytArr = new byte[lenArr * numOfBytesInT];

            Buffer.BlockCopy(arr, 0, bytArr, 0, bytArr.Length);
            writer.Write(bytArr);
            writer.Flush();
        }

        /// <summary>
        /// Writes a rank 2 array to the pipe as a flat array so the receiving pipe may read it.
        /// </summary>
        /// <param name="writer"></param>
        /// <param name="arr"></param>
        public static void WriteSqueezedArray<T>(BinaryWriter writer, T[,] arr) where T : struct
        {
            // Flattens a rank-2 array in row-major order, so a 2×3 array is sent as count 6 and
            // then the rows one after another. The dimensions are not sent; the receiver reads it
            // with ReadArray and must know the shape itself.
            if (arr == null || arr.Length == 0)
            {
                writer.Write(0);
                writer.Flush();
                return;
            }

            if (typeof(T) == typeof(bool))
            {
                // Enumerating a rank-2 array with Cast goes in row-major order, the same order
                // that BlockCopy uses for other types.
                WriteArrayBool(writer, ((object)arr as bool[,]).Cast<bool>().ToArray());
                return;
            }

            int lenArr = arr.Length;

            writer.Write(lenArr);

            int numOfBytesInT = BinaryReaderWriterExtensions.BytesPerElement<T>();
            byte[] bytArr = new byte[lenArr * numOfBytesInT];

            Buffer.BlockCopy(arr, 0, bytArr, 0, bytArr.Length);
            writer.Write(bytArr);
            writer.Flush();
        }

        /// <summary>
        /// Writes an array of type boolean to a pipe so that the receiving pipe may read it.
        /// </summary>
        /// <param name="writer"></param>
        /// <param name="arr"></param>
        public static void WriteArrayBool(BinaryWriter writer, bool[] arr)
        {
            // An empty array also comes out as a count of 0, through WriteArray.
            if (arr == null)
            {
                writer.Write(0);
                writer.Flush();
                return;
            }

            int lenArr = arr.Length;

            // The new byte array starts as all zeros, so only the true entries need to be set to
            // 1.
            byte[] barr = new byte[lenArr];

            for (int n = 0; n < lenArr; n++)
            {
                if (arr[n])
                    barr[n] = 1;
            }

            Pipe.WriteArray(writer, barr);
        }

        /// <summary>
        /// Writes a string to a pipe so it may be read by the receiving pipe.
        /// </summary>
        /// <param name="writer"></param>
        /// <param name="s"></param>
        public static void WriteString(BinaryWriter writer, string s)
        {
            // ASCIIEncoding replaces any character outside ASCII with '?', so such text does not
            // round-trip.
            var enc = new ASCIIEncoding();
            byte[] buffer = enc.GetBytes(s);
            WriteArray(writer, buffer);
        }
        /// <summary>
        /// Reads a string off a pipe.
        /// </summary>
        /// <param name="reader"></param>
        /// <returns></returns>
        public static string ReadString(BinaryReader reader)
        {
            // A count of 0 decodes to an empty string.
            byte[] buf = ReadArray<byte>(reader);

            var enc = new ASCIIEncoding();
            return enc.GetString(buf);
        }

        public static void WriteStringArray(BinaryWriter writer, System.Collections.Generic.IList<string> arr)
        {
            // The string count is written first, then each string as its own length-prefixed byte
            // array; an empty list writes only the count.
            var i32Cnt = arr.Count;
            writer.Write(i32Cnt);
            if (arr.Count == 0)
                return;
            var enc = new ASCIIEncoding();

            for (int n = 0; n < arr.Count; n++)
            {
                string s = arr[n];
                byte[] buffer = enc.GetBytes(s);
                WriteArray(writer, buffer);
            }
        }

        public static string[] ReadStringArray(BinaryReader reader)
        {
            // This mirrors WriteStringArray: first the string count, then one framed byte array
            // per string.
            var i32Cnt = reader.ReadInt32();
            if (i32Cnt == 0)
                return Array.Empty<string>();
            if (i32Cnt < 0)
                throw new InvalidDataException("String count read from the pipe is negative.");
            var enc = new ASCIIEncoding();
            var arr = new System.Collections.Generic.List<string>();
            for (int n = 0; n < i32Cnt; n++)
            {
                byte[] buf = ReadArray<byte>(reader);


                arr.Add(enc.GetString(buf));
            }
            return arr.ToArray();
        }

        /// <summary>
        /// Writes a Date to a pipe so it may be read by the receiving pipe.
        /// </summary>
        /// <param name="bw"></param>
        /// <param name="dt"></param>
        public static void WriteDate(BinaryWriter bw, DateTime dt)
        {
            // Writes the Windows file time as 8 bytes. This is a different encoding from the
            // ToBinary values used for DateTime arrays, so a date written here must be read with
            // ReadDate. Dates before 1601 make ToFileTimeUtc throw.
            long lng = dt.ToFileTimeUtc();
            bw.Write(lng);
        }
        /// <summary>
        /// Reads a Date off a pipe.
        /// </summary>
        /// <param name="br"></param>
        /// <returns></returns>
        public static DateTime ReadDate(BinaryReader br)
        {
            long lng = br.ReadInt64();
            // The DateTime that comes back has Kind Utc.
            return DateTime.FromFileTimeUtc(lng);
        }

        /// <summary>
        /// String constants that name commands; any of them can be passed as the command argument
        /// of FormatArgs.
        /// </summary>
        public static class PipeCommands
        {
            public const string GenerateMesh = "GenerateMesh";
            public const string StartRASMapper = "Mapper";
            public const string ReadHDF5 = "ReadHDF5";
            public const string StreamGeometry = "StreamGeometry";

            public const string StreamResult = "StreamResult";
            public const string StreamResultAsync = "StreamResultAsync";
            public const string StreamHDF5Async = "StreamHDF5Async";
            public const string ImportMetRasterData = "ImportMetRasterData";
        }

        /// <summary>
        /// Blocks until a client connects, then returns the connected stream.
        /// </summary>
        public static NamedPipeServerStream StartServerWaitConnection(string name)
        {
            Console.WriteLine("Starting server on " + name.InSingleQuotes());
            NamedPipeServerStream pipeStream = new NamedPipeServerStream(name);
            pipeStream.WaitForConnection();
            Console.WriteLine("Client connected.");
            return pipeStream;
        }

        public static NamedPipeServerStream StartAsyncServerWaitConnection(string name)
        {
            Console.WriteLine("Starting async server on " + name.InSingleQuotes());
            // This allows only one server instance in byte mode. The Asynchronous option applies
            // to later I/O on the stream, but WaitForConnection here still blocks.
            NamedPipeServerStream pipeStream = new NamedPipeServerStream(name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.Asynchronous);
            pipeStream.WaitForConnection();
            Console.WriteLine("Client connected.");
            return pipeStream;
        }

        public static NamedPipeClientStream StartClientWaitConnection(string name)
        {
            Console.WriteLine("Starting client on " + name.InSingleQuotes());
            // Connect blocks until a server with this name is available on the local machine.
            NamedPipeClientStream pipeStream = new NamedPipeClientStream(name);
            pipeStream.Connect();
            Console.WriteLine("Client connected.");
            return pipeStream;
        }

        public static NamedPipeClientStream StartAsyncClientWaitConnection(string name)
        {
            Console.WriteLine("Starting async client on " + name.InSingleQuotes());
            // "." names the local machine; the Asynchronous option allows async I/O on the
            // returned stream.
            NamedPipeClientStream pipeStream = new NamedPipeClientStream(".", name, PipeDirection.InOut, PipeOptions.Asynchronous);
            pipeStream.Connect();
            Console.WriteLine("Client connected.");
            return pipeStream;
        }
    }


}
