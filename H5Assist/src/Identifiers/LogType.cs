using System;
using System.IO;

namespace H5Assist.Identifiers
{
    /// <summary>
    /// Logging flags as the writer reads them (same bits as the reader's recording and safety-check flags).
    /// </summary>
    [Flags]
    public enum LogType
    {
        Blank = 0,
        WriteAttribute = 1 << 0,
        SafetyChecks = 1 << 1
    }

    /// <summary>
    /// A write-only stream into a reusable byte array, starting at a given offset; the array is replaced by a
    /// larger one when the data outgrows it. Length counts from the start of the array.
    /// </summary>
    public class CustomMemoryStream : Stream
    {
        private byte[] _buffer;
        private int _length;

        public CustomMemoryStream(byte[] buffer, int offset)
        {
            _buffer = buffer ?? new byte[0];
            EnsureCapacity(offset);
            _length = offset;
        }

        public byte[] Buffer => _buffer;

        /// <summary>
        /// Reserves count more bytes at the end (left as they are in the array).
        /// </summary>
        public void AddLength(int count)
        {
            EnsureCapacity(_length + count);
            _length += count;
        }

        private void EnsureCapacity(int size)
        {
            if (size <= _buffer.Length)
                return;
            byte[] larger = new byte[Math.Max(size, _buffer.Length * 2)];
            System.Buffer.BlockCopy(_buffer, 0, larger, 0, _length);
            _buffer = larger;
        }

        public override void Write(byte[] buffer, int offset, int count)
        {
            EnsureCapacity(_length + count);
            System.Buffer.BlockCopy(buffer, offset, _buffer, _length, count);
            _length += count;
        }

        public override bool CanRead => false;
        public override bool CanSeek => false;
        public override bool CanWrite => true;
        public override long Length => _length;
        public override long Position { get => _length; set => throw new NotSupportedException(); }
        public override void Flush() { }
        public override int Read(byte[] buffer, int offset, int count) => throw new NotSupportedException();
        public override long Seek(long offset, SeekOrigin origin) => throw new NotSupportedException();
        public override void SetLength(long value) => throw new NotSupportedException();
    }
}
