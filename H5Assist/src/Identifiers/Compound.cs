using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using HDF.PInvoke;

namespace H5Assist.Identifiers
{
    /// <summary>
    /// One field (column) of a compound type: its name, .NET type, byte offset in a record and byte size.
    /// </summary>
    public class CompoundFieldDefinition
    {
        public string Name { get; }
        public Type Type { get; }
        public int Offset { get; }
        public int Size { get; }

        public CompoundFieldDefinition(string name, Type type, int offset, int size)
        {
            Name = name;
            Type = type;
            Offset = offset;
            Size = size;
        }

        public override string ToString()
        {
            return Name;
        }
    }

    /// <summary>
    /// The fields of a compound (table) dataset, packed one after the other in the order they are added.
    /// </summary>
    public class CompoundTypeDefinition
    {
        public List<CompoundFieldDefinition> Fields { get; } = new List<CompoundFieldDefinition>();

        public void AddField<T>(string name) where T : struct
        {
            // bool is stored as a one-byte HDF5 boolean.
            int size = typeof(T) == typeof(bool) ? 1 : Marshal.SizeOf<T>();
            Fields.Add(new CompoundFieldDefinition(name, typeof(T), SumSize(), size));
        }

        public void AddStringField(string name, int length)
        {
            Fields.Add(new CompoundFieldDefinition(name, typeof(string), SumSize(), Math.Max(1, length)));
        }

        /// <summary>
        /// Adds a copy of a field read from another compound type, placed after the fields already here.
        /// </summary>
        public void AddField(CompoundFieldDefinition field)
        {
            Fields.Add(new CompoundFieldDefinition(field.Name, field.Type, SumSize(), field.Size));
        }

        /// <summary>
        /// Position of the first field with this name, or -1.
        /// </summary>
        public int ColumnIndex(string name)
        {
            return Fields.FindIndex(f => f.Name == name);
        }

        /// <summary>
        /// Bytes in one record.
        /// </summary>
        public int SumSize()
        {
            return Fields.Count == 0 ? 0 : Fields.Max(f => f.Offset + f.Size);
        }

        /// <summary>
        /// Makes the HDF5 compound type (the caller closes it).
        /// </summary>
        internal long CreateType()
        {
            long type = H5T.create(H5T.class_t.COMPOUND, (IntPtr)SumSize());
            foreach (var field in Fields)
            {
                long member = H5DataTypeID.CreateType(field.Type, field.Size);
                // A bool field keeps 1 bit of its byte, which tells it from a byte field on reading.
                if (field.Type == typeof(bool)) H5T.set_precision(member, (IntPtr)1);
                H5T.insert(type, field.Name, (IntPtr)field.Offset, member);
                H5T.close(member);
            }
            return type;
        }
    }

    /// <summary>
    /// A compound dataset read into memory, one array per field.
    /// </summary>
    public class CompoundDataset
    {
        private readonly Dictionary<CompoundFieldDefinition, Array> _columns;

        public CompoundDataset(Dictionary<CompoundFieldDefinition, Array> columns)
        {
            _columns = columns;
        }

        /// <summary>
        /// The values of the first field with this name, or null when there is no such field.
        /// </summary>
        public T[] GetColumn<T>(string name)
        {
            foreach (var kvp in _columns)
            {
                if (kvp.Key.Name == name)
                    return (T[])kvp.Value;
            }
            return null;
        }
    }

    /// <summary>
    /// Fills the records of an existing 1D compound dataset column by column; the records are written
    /// (and the dataset extended to the record count) on Dispose.
    /// </summary>
    public class CompoundWriter : IDisposable
    {
        private H5DatasetID _dataset;
        private readonly int _count;
        private readonly int _recordSize;
        private readonly byte[] _buffer;

        public CompoundTypeDefinition DataType { get; }

        public CompoundWriter(H5Writer writer, string datasetName, int count)
        {
            _dataset = H5DatasetID.Open(writer.H5FileID, datasetName, true, true);
            DataType = _dataset.DataType.GetCompoundDataType();
            _recordSize = _dataset.DataType.GetSize();
            _count = count;
            _buffer = new byte[(long)count * _recordSize];
        }

        public void WriteColumn<T>(int columnIndex, T[] values)
        {
            var field = DataType.Fields[columnIndex];
            int n = Math.Min(values.Length, _count);
            if (field.Type == typeof(string))
            {
                var ascii = new ASCIIEncoding();
                for (int i = 0; i < n; i++)
                {
                    string s = values[i] == null ? string.Empty : values[i].ToString();
                    byte[] bytes = ascii.GetBytes(s);
                    int len = Math.Min(bytes.Length, field.Size);
                    int start = i * _recordSize + field.Offset;
                    Array.Clear(_buffer, start, field.Size);
                    Buffer.BlockCopy(bytes, 0, _buffer, start, len);
                }
                return;
            }
            if (typeof(T) == field.Type)
            {
                // Same type: the values' bytes go straight into their slots.
                byte[] raw = new byte[n * field.Size];
                Buffer.BlockCopy(values, 0, raw, 0, raw.Length);
                for (int i = 0; i < n; i++)
                    Buffer.BlockCopy(raw, i * field.Size, _buffer, i * _recordSize + field.Offset, field.Size);
                return;
            }
            // Other types are converted to the field's type first (e.g. Integer values into a Short field).
            for (int i = 0; i < n; i++)
            {
                byte[] bytes = ToBytes(Convert.ChangeType(values[i], field.Type), field.Type);
                Buffer.BlockCopy(bytes, 0, _buffer, i * _recordSize + field.Offset, field.Size);
            }
        }

        /// <summary>
        /// Writes a column whose element type is only known at run time (e.g. a column from ReadCompoundElements).
        /// </summary>
        public void WriteColumn(int columnIndex, Array values)
        {
            var objects = new object[values.Length];
            Array.Copy(values, objects, values.Length);
            WriteColumn<object>(columnIndex, objects);
        }

        private static byte[] ToBytes(object value, Type type)
        {
            if (type == typeof(byte)) return new[] { (byte)value };
            if (type == typeof(sbyte)) return new[] { unchecked((byte)(sbyte)value) };
            if (type == typeof(bool)) return BitConverter.GetBytes((bool)value);
            if (type == typeof(short)) return BitConverter.GetBytes((short)value);
            if (type == typeof(ushort)) return BitConverter.GetBytes((ushort)value);
            if (type == typeof(int)) return BitConverter.GetBytes((int)value);
            if (type == typeof(uint)) return BitConverter.GetBytes((uint)value);
            if (type == typeof(long)) return BitConverter.GetBytes((long)value);
            if (type == typeof(ulong)) return BitConverter.GetBytes((ulong)value);
            if (type == typeof(float)) return BitConverter.GetBytes((float)value);
            if (type == typeof(double)) return BitConverter.GetBytes((double)value);
            throw new NotSupportedException("Compound field type " + type);
        }

        public void Dispose()
        {
            if (_dataset == null)
                return;
            try
            {
                ulong[] dims = new ulong[1];
                H5S.get_simple_extent_dims(_dataset.SpaceId, dims, null);
                if (dims[0] < (ulong)_count)
                {
                    H5D.set_extent(_dataset.DatasetId, new ulong[] { (ulong)_count });
                    H5S.close(_dataset.SpaceId);
                    _dataset.SpaceId = H5D.get_space(_dataset.DatasetId);
                }
                if (_count > 0)
                {
                    var handle = GCHandle.Alloc(_buffer, GCHandleType.Pinned);
                    try
                    {
                        long memSpace = H5S.create_simple(1, new ulong[] { (ulong)_count }, null);
                        H5S.select_hyperslab(_dataset.SpaceId, H5S.seloper_t.SET, new ulong[] { 0 }, null, new ulong[] { (ulong)_count }, null);
                        int status = H5D.write(_dataset.DatasetId, _dataset.DataType.TypeId, memSpace, _dataset.SpaceId, H5P.DEFAULT, handle.AddrOfPinnedObject());
                        H5S.close(memSpace);
                        if (status < 0)
                            throw new Exception("Writing compound records failed.");
                    }
                    finally
                    {
                        handle.Free();
                    }
                }
            }
            finally
            {
                _dataset.Dispose();
                _dataset = null;
            }
        }
    }
}
