/*
 * Collects writes in a MemoryStream and, on Dispose, writes them to the wrapped writer as one
 * length-prefixed byte array, the layout BufferedBinaryReader reads back. Nothing reaches the
 * target until Dispose.
 */
using System;
using System.IO;
using System.Text;

namespace Utility.Extensions
{
	public class BufferedBinaryWriter : IDisposable
	{
		public BinaryWriter Writer;
		public MemoryStream Stream;
		BinaryWriter _flushToThis;

		public BufferedBinaryWriter(BinaryWriter bw)
		{
			_flushToThis = bw;
			Stream = new MemoryStream();
			Writer = new BinaryWriter(Stream, Encoding.Default, true);
		}

		public void Dispose()
		{
			// Copy buffered write to target writer
			byte[] buffer = new byte[Stream.Length];
			// GetBuffer exposes the whole internal buffer, which can be longer than the data
			// written, so only Length bytes are copied.
			Buffer.BlockCopy(Stream.GetBuffer(), 0, buffer, 0, buffer.Length);
			_flushToThis.WriteArray(buffer);

			Stream.Dispose();
		}
	}
}
