// Stand-in for the outside library TiffBinaryReader, written from its caller in RasProcess
// (TiffDiagnostic, the TiffDiag command), which prints every public property of a TiffFile
// recursively. The header and the directory entries are read here; tag names and values come
// from BitMiracle.LibTiff.NET.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using BitMiracle.LibTiff.Classic;

namespace TiffBinaryReader
{
    /// <summary>The parsed structure of a TIFF or BigTIFF file: header and every image file directory.</summary>
    public class TiffFile : IDisposable
    {
        private Tiff _tiff;
        private FileStream _stream;

        public string FileName { get; }

        /// <summary>"II" (little-endian) or "MM" (big-endian).</summary>
        public string ByteOrder { get; }

        /// <summary>42 for classic TIFF, 43 for BigTIFF.</summary>
        public int Version { get; }

        public List<TiffDirectory> Directories { get; } = new List<TiffDirectory>();

        /// <summary>Warnings and errors the TIFF reader reported while reading, one per line.</summary>
        public string ReaderMessages { get; }

        public TiffFile(string filename)
        {
            FileName = filename;
            var header = new byte[4];
            _stream = new FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            if (_stream.Read(header, 0, 4) != 4)
            {
                Dispose();
                throw new InvalidDataException("Not a TIFF file (too short): " + filename);
            }
            ByteOrder = Encoding.ASCII.GetString(header, 0, 2);
            if (ByteOrder != "II" && ByteOrder != "MM")
            {
                Dispose();
                throw new InvalidDataException("Not a TIFF file (byte order mark " + ByteOrder + "): " + filename);
            }
            Version = (int)ReadUnsigned(header, 2, 2);

            var messages = new MessageCollector();
            TiffErrorHandler previous = Tiff.SetErrorHandler(messages);
            try
            {
                _tiff = Tiff.Open(filename, "r");
                if (_tiff == null)
                    throw new InvalidDataException("The TIFF reader could not open " + filename + ": " + messages.Text);
                short count = _tiff.NumberOfDirectories();
                for (short i = 0; i < count; i++)
                {
                    // Open has already read the first directory: reading it again would repeat its warnings.
                    if (i > 0 && !_tiff.SetDirectory(i))
                        break;
                    Directories.Add(new TiffDirectory(this, _tiff, i));
                }
            }
            catch
            {
                Dispose();
                throw;
            }
            finally
            {
                Tiff.SetErrorHandler(previous);
                ReaderMessages = messages.Text;
            }
        }

        public void Dispose()
        {
            _tiff?.Dispose();
            _tiff = null;
            _stream?.Dispose();
            _stream = null;
        }

        /// <summary>The (tag, field type, value count) of each entry of the directory at offset, as stored in the file.</summary>
        internal List<(int Tag, int Type, long Count)> ReadEntries(long offset)
        {
            bool big = Version == 43;
            int countSize = big ? 8 : 2, entrySize = big ? 20 : 12, countFieldSize = big ? 8 : 4;
            var buffer = new byte[countSize];
            _stream.Position = offset;
            ReadExactly(buffer);
            long n = (long)ReadUnsigned(buffer, 0, countSize);
            var entries = new List<(int, int, long)>();
            var entry = new byte[entrySize];
            for (long i = 0; i < n; i++)
            {
                ReadExactly(entry);
                entries.Add(((int)ReadUnsigned(entry, 0, 2), (int)ReadUnsigned(entry, 2, 2), (long)ReadUnsigned(entry, 4, countFieldSize)));
            }
            return entries;
        }

        private void ReadExactly(byte[] buffer)
        {
            if (_stream.Read(buffer, 0, buffer.Length) != buffer.Length)
                throw new InvalidDataException("The TIFF file ends inside a directory: " + FileName);
        }

        private ulong ReadUnsigned(byte[] bytes, int start, int size)
        {
            ulong value = 0;
            for (int i = 0; i < size; i++)
            {
                int b = ByteOrder == "II" ? start + size - 1 - i : start + i;
                value = value << 8 | bytes[b];
            }
            return value;
        }

        private class MessageCollector : TiffErrorHandler
        {
            private readonly StringBuilder _text = new StringBuilder();

            public string Text => _text.ToString().TrimEnd();

            public override void WarningHandler(Tiff tif, string method, string format, params object[] args)
            {
                _text.AppendLine("Warning " + method + ": " + string.Format(format, args));
            }

            public override void WarningHandlerExt(Tiff tif, object clientData, string method, string format, params object[] args)
            {
            }

            public override void ErrorHandler(Tiff tif, string method, string format, params object[] args)
            {
                _text.AppendLine("Error " + method + ": " + string.Format(format, args));
            }

            public override void ErrorHandlerExt(Tiff tif, object clientData, string method, string format, params object[] args)
            {
            }
        }
    }

    /// <summary>One image file directory (IFD) and the tags set in it.</summary>
    public class TiffDirectory
    {
        private const int MaxValuesShown = 32;

        public int Index { get; }

        /// <summary>Byte offset of the directory in the file.</summary>
        public long Offset { get; }

        public bool IsTiled { get; }

        public List<TiffTagEntry> Tags { get; } = new List<TiffTagEntry>();

        internal TiffDirectory(TiffFile file, Tiff tiff, int index)
        {
            Index = index;
            Offset = tiff.CurrentDirOffset();
            IsTiled = tiff.IsTiled();

            // The entries are listed as the file stores them; their values come from the TIFF reader.
            foreach (var (code, type, count) in file.ReadEntries(Offset))
            {
                TiffFieldInfo info = tiff.FieldWithTag((TiffTag)code);
                string name = info?.Name ?? (Enum.IsDefined(typeof(TiffTag), Enum.ToObject(typeof(TiffTag), code)) ? ((TiffTag)code).ToString() : "Tag" + code);
                string typeName = Enum.IsDefined(typeof(TiffType), Enum.ToObject(typeof(TiffType), type)) ? Enum.ToObject(typeof(TiffType), type).ToString() : "Type" + type;
                string value;
                try
                {
                    FieldValue[] values = tiff.GetField((TiffTag)code);
                    value = values == null ? "" : Format(values, (TiffType)type);
                }
                catch (Exception ex)
                {
                    value = "(not readable: " + ex.Message + ")";
                }
                Tags.Add(new TiffTagEntry(code, name, typeName, count, value));
            }
        }

        private static string Format(FieldValue[] values, TiffType type)
        {
            if (type == TiffType.ASCII)
                return string.Join("; ", values.Select(v => v.Value is byte[] bytes ? Encoding.ASCII.GetString(bytes).TrimEnd('\0') : FormatValue(v.Value)));
            return string.Join("; ", values.Select(v => FormatValue(v.Value is byte[] ? Numbers(v, type) : v.Value)));
        }

        // The reader holds the values of tags it doesn't know as raw bytes.
        private static object Numbers(FieldValue v, TiffType type)
        {
            switch (type)
            {
                case TiffType.SHORT: return v.ToUShortArray();
                case TiffType.SSHORT: return v.ToShortArray();
                case TiffType.LONG: return v.ToUIntArray();
                case TiffType.SLONG: return v.ToIntArray();
                case TiffType.DOUBLE: return v.ToDoubleArray();
                default: return v.Value;
            }
        }

        private static string FormatValue(object value)
        {
            if (value is string s)
                return s.TrimEnd('\0');
            if (value is Array array)
            {
                IEnumerable<string> shown = array.Cast<object>().Take(MaxValuesShown).Select(o => Convert.ToString(o, System.Globalization.CultureInfo.InvariantCulture));
                string text = "[" + string.Join(", ", shown);
                return array.Length > MaxValuesShown ? text + ", ... (" + array.Length + " values)]" : text + "]";
            }
            return Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture);
        }
    }

    /// <summary>One entry of a directory: tag number and name, field type, value count and value(s) as text.</summary>
    public class TiffTagEntry
    {
        public int Code { get; }
        public string Name { get; }
        public string Type { get; }
        public long Count { get; }
        public string Value { get; }

        internal TiffTagEntry(int code, string name, string type, long count, string value)
        {
            Code = code;
            Name = name;
            Type = type;
            Count = count;
            Value = value;
        }
    }
}
