/*
 * Writes and reads length-prefixed arrays, strings and dates on BinaryWriter and BinaryReader. A
 * 1-D array is an Int32 element count followed by raw element bytes copied with Buffer.BlockCopy,
 * and a 2-D array writes two Int32 dimensions first. Bools travel as one byte each through the
 * byte-array path, and strings as ASCII byte arrays, so each Read method parses exactly the layout
 * its Write counterpart produces. Before allocating, the readers check counts against the bytes
 * left in seekable streams.
 */
using System;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading.Tasks;

namespace Utility.Extensions
{
	public static class BinaryReaderWriterExtensions
	{
		/// <summary>
		/// Bytes per element of a primitive array, as BlockCopy counts them. Marshal.SizeOf gives the
		/// unmanaged size, which matches for primitive types other than char (1 against 2), so char
		/// uses sizeof.
		/// </summary>
		internal static int BytesPerElement<T>() where T : struct
		{
			return typeof(T) == typeof(char) ? sizeof(char) : Marshal.SizeOf(default(T));
		}

		public static void WriteArray<T>(this BinaryWriter bw, T[] arr) where T : struct
		{
			// Null and empty arrays both write a lone 0 count, so the reader returns an empty
			// array for either, never null.
			if (arr == null || arr.Length == 0)
			{
				bw.Write(0);
				bw.Flush();
				return;
			}

			// bool takes a byte path because Marshal.SizeOf reports 4 bytes for bool while a
			// bool[] stores 1 byte per element.
			if (typeof(T) == typeof(bool))
			{
				WriteArrayBool(bw, arr as bool[]);
				return;
			}

			int size = arr.Length;
			bw.Write(size);

			int bytesPerT = BytesPerElement<T>();
			// Example: three ints produce the count 3 followed by 12 data bytes.
			byte[] data = new byte[size * bytesPerT];
			Buffer.BlockCopy(arr, 0, data, 0, data.Length);

			bw.Write(data);
			bw.Flush();
		}

		public static T[] ReadArray<T>(this BinaryReader br) where T : struct
		{
			if (typeof(T) == typeof(bool))
			{
				return ReadArrayBool(br) as T[];
			}

			int size = br.ReadInt32();
			if (size == 0)
			{
				return new T[0];
			}

			int bytesPerT = BytesPerElement<T>();
			// GetPayloadLength rejects negative or overflowing counts and, on seekable streams,
			// counts needing more bytes than remain.
			int byteCount = GetPayloadLength(br, size, bytesPerT);
			byte[] data = br.ReadBytes(byteCount);
			T[] retVal = new T[size];
			// Copies data.Length bytes, so if ReadBytes returns fewer at the end of a non-seekable
			// stream, the trailing elements stay at their default value.
			Buffer.BlockCopy(data, 0, retVal, 0, data.Length);

			return retVal;
		}

		public static void WriteArray<T>(this BinaryWriter bw, T[,] arr) where T : struct
		{
			if (arr == null || arr.Length == 0)
			{
				bw.Write(0);
				bw.Write(0);
				bw.Flush();
				return;
			}

			if (typeof(T) == typeof(bool))
			{
				throw new NotImplementedException();
			}

			// The dimensions are written in GetLength(0), GetLength(1) order, and BlockCopy copies
			// the elements in row-major order.
			int sizeX = arr.GetLength(0);
			int sizeY = arr.GetLength(1);

			bw.Write(sizeX);
			bw.Write(sizeY);

			int bytesPerT = BytesPerElement<T>();
			byte[] data = new byte[sizeX * sizeY * bytesPerT];
			Buffer.BlockCopy(arr, 0, data, 0, data.Length);

			bw.Write(data);
			bw.Flush();
		}

		public static void ReadArray<T>(this BinaryReader br, ref T[,] arr) where T : struct
		{
			if (typeof(T) == typeof(bool))
			{
				throw new NotImplementedException();
			}

			int sizeX = br.ReadInt32();
			int sizeY = br.ReadInt32();
			if (sizeX < 0 || sizeY < 0)
			{
				throw new InvalidDataException("Array length in stream is out of range.");
			}

			int bytesPerT = BytesPerElement<T>();
			// The product is computed as a long, so large dimensions such as 70000 by 70000 cannot
			// wrap around before the range check.
			int byteCount = GetPayloadLength(br, (long)sizeX * sizeY, bytesPerT);
			arr = new T[sizeX, sizeY];

			// The array is assigned before this return, so the caller's ref holds an empty array
			// with the stored shape.
			if (sizeX == 0 || sizeY == 0) { return; }

			byte[] data = br.ReadBytes(byteCount);
			Buffer.BlockCopy(data, 0, arr, 0, data.Length);
		}

		private static int GetPayloadLength(BinaryReader br, long count, int bytesPerT)
		{
			// Example: for 4-byte elements the largest accepted count is 536870911, which is
			// int.MaxValue / 4.
			if (count < 0 || count > int.MaxValue / bytesPerT)
			{
				throw new InvalidDataException("Array length in stream is out of range.");
			}

			int byteCount = (int)count * bytesPerT;
			Stream s = br.BaseStream;
			// Non-seekable streams skip this check and rely on ReadBytes instead.
			if (s.CanSeek && byteCount > s.Length - s.Position)
			{
				throw new EndOfStreamException();
			}

			return byteCount;
		}

		public static void WriteArrayBool(this BinaryWriter bw, bool[] arr)
		{
			if (arr == null)
			{
				bw.Write(0);
				bw.Flush();
				return;
			}

			int size = arr.Length;
			byte[] data = new byte[size];
			// true becomes 1 and false 0, then the bytes are written as an ordinary
			// length-prefixed byte array.
			for (int i = 0; i < size; ++i)
			{
				if (arr[i]) { data[i] = 1; }
			}

			WriteArray(bw, data);
		}

		public static bool[] ReadArrayBool(this BinaryReader br)
		{
			byte[] arr = br.ReadArray<byte>();
			if (null == arr)
			{
				return new bool[0];
			}

			bool[] b = new bool[arr.Length];
			for (int i = 0; i < b.Length; ++i)
			{
				// Any nonzero byte reads back as true.
				if (0 < arr[i])
				{
					b[i] = true;
				}
				else
				{
					b[i] = false;
				}
			}

			return b;
		}

		public static void WriteArrayString(this BinaryWriter bw, string[] arr)
		{
			if (arr == null)
			{
				bw.Write(0);
				bw.Flush();
				return;
			}

			int size = arr.Length;
			// The array count is written first, then each string as its own length-prefixed ASCII
			// byte array.
			bw.Write(size);

			for (int i = 0; i < size; ++i)
			{
				bw.WriteStringA(arr[i]);
			}
		}

		public static string[] ReadArrayString(this BinaryReader br)
		{
			int size = br.ReadInt32();
			if (size == 0)
			{
				return new string[0];
			}

			Stream s = br.BaseStream;
			// Each string needs at least its 4-byte count, so on a seekable stream the size cannot
			// exceed the remaining bytes divided by 4.
			if (size < 0 || (s.CanSeek && size > (s.Length - s.Position) / sizeof(int)))
			{
				throw new InvalidDataException("Array length in stream is out of range.");
			}

			string[] data = new string[size];
			for (int i = 0; i < size; ++i)
			{
				data[i] = br.ReadStringA();
			}

			return data;
		}

		public static void WriteStringA(this BinaryWriter bw, string s)
		{
			ASCIIEncoding enc = new ASCIIEncoding();
			// ASCIIEncoding replaces characters outside ASCII with '?', so such strings do not
			// round-trip unchanged.
			byte[] data = enc.GetBytes(s);

			WriteArray(bw, data);
		}

		public static string ReadStringA(this BinaryReader br)
		{
			// https://msdn.microsoft.com/en-us/library/20bw873z(v=vs.110).aspx
			byte[] data = ReadArray<byte>(br);
			ASCIIEncoding enc = new ASCIIEncoding();
			var str = enc.GetString(data);

			return str;
		}

		/// <summary>
		/// Reads the same layout as ReadStringA, an Int32 length and then ASCII bytes, directly
		/// from BaseStream, with strings capped at 1024 bytes by the buffer.
		/// </summary>
		public static async Task<string> ReadStringAsync(this BinaryReader br)
		{
			byte[] filenameBuf = new byte[1024];
			ASCIIEncoding enc = new ASCIIEncoding();

			// Read string length from next 4 bytes
			if (4 != await br.BaseStream.ReadAsync(filenameBuf, 0, 4))
			{
				throw new Exception();
			}
			int strLen = BitConverter.ToInt32(filenameBuf, 0);
			if (strLen < 0 || strLen > filenameBuf.Length)
			{
				throw new InvalidDataException("String length in stream is out of range.");
			}

			// Read actual string and convert from buffered ascii to c# string (UTF16)
			int total = 0;
			// Loops because ReadAsync may return fewer bytes than requested.
			while (total < strLen)
			{
				int read = await br.BaseStream.ReadAsync(filenameBuf, total, strLen - total);
				if (read == 0)
				{
					throw new EndOfStreamException();
				}
				total += read;
			}
			return enc.GetString(filenameBuf, 0, strLen);
		}

		public static void Write(this BinaryWriter bw, DateTime dt)
		{
			// https://msdn.microsoft.com/en-us/library/k862s8b8(v=vs.110).aspx
			bw.WriteStringA(dt.ToString("o", CultureInfo.InvariantCulture));
		}

		public static DateTime ReadDate(this BinaryReader br)
		{
			// https://msdn.microsoft.com/en-us/library/k862s8b8(v=vs.110).aspx
			string s = br.ReadStringA();
			DateTime dt;
			// Strings not in round-trip form fall back to DateTime.Parse, which throws if the text
			// is not a date.
			return DateTime.TryParseExact(s, "o", CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, out dt) ? dt : DateTime.Parse(s);
		}

	}
}
