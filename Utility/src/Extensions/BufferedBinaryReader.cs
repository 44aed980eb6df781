using System;
using System.IO;

namespace Utility.Extensions
{
	public class BufferedBinaryReader : IDisposable
	{
		public BinaryReader Reader;

		public BufferedBinaryReader(BinaryReader br)
		{
			// Buffer whole input stream
			byte[] inputBuffer = br.ReadArray<byte>();

			// Install buffer in memory stream and wrap with BinaryReader
			Reader = new BinaryReader(new MemoryStream(inputBuffer));
		}

		public void Dispose()
		{
			Reader.Dispose();
		}
	}
}
