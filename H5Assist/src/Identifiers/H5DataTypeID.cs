using System;
using System.Runtime.InteropServices;
using HDF.PInvoke;

namespace H5Assist.Identifiers
{
    /// <summary>
    /// A datatype handle of a dataset or attribute, with the mapping between HDF5 types and .NET types.
    /// </summary>
    public class H5DataTypeID : IDisposable
    {
        public long TypeId { get; private set; }

        public H5DataTypeID(long typeId)
        {
            TypeId = typeId;
        }

        public int GetSize()
        {
            return (int)H5T.get_size(TypeId);
        }

        public bool TypeMatches<T>()
        {
            return TypeMatch<T>(TypeId);
        }

        /// <summary>
        /// Reads the fields (name, type, offset, size) of a compound type.
        /// </summary>
        public CompoundTypeDefinition GetCompoundDataType()
        {
            if (H5T.get_class(TypeId) != H5T.class_t.COMPOUND)
                throw new InvalidOperationException("Datatype is not a compound type.");
            var def = new CompoundTypeDefinition();
            int n = H5T.get_nmembers(TypeId);
            for (uint i = 0; i < n; i++)
            {
                IntPtr namePtr = H5T.get_member_name(TypeId, i);
                string name = Marshal.PtrToStringAnsi(namePtr);
                H5.free_memory(namePtr);
                int offset = (int)H5T.get_member_offset(TypeId, i);
                long memberType = H5T.get_member_type(TypeId, i);
                Type type = TypeConvert(memberType, 0);
                int size = (int)H5T.get_size(memberType);
                H5T.close(memberType);
                def.Fields.Add(new CompoundFieldDefinition(name, type, offset, size));
            }
            return def;
        }

        public static Type TypeConvert(H5DatasetID dataset, int dims)
        {
            return TypeConvert(dataset.DataType.TypeId, dims);
        }

        /// <summary>
        /// The .NET type of an HDF5 type: the element type for dims 0, else an array of that rank.
        /// Compound types give CompoundFieldDefinition; types with no mapping give null.
        /// </summary>
        public static Type TypeConvert(long typeId, int dims)
        {
            Type element = null;
            int size = (int)H5T.get_size(typeId);
            switch (H5T.get_class(typeId))
            {
                case H5T.class_t.INTEGER:
                    bool signed = H5T.get_sign(typeId) != H5T.sign_t.NONE;
                    if (size == 1) element = signed ? typeof(sbyte) : (int)H5T.get_precision(typeId) == 1 ? typeof(bool) : typeof(byte);
                    else if (size == 2) element = signed ? typeof(short) : typeof(ushort);
                    else if (size == 4) element = signed ? typeof(int) : typeof(uint);
                    else if (size == 8) element = signed ? typeof(long) : typeof(ulong);
                    break;
                case H5T.class_t.FLOAT:
                    if (size == 4) element = typeof(float);
                    else if (size == 8) element = typeof(double);
                    break;
                case H5T.class_t.STRING:
                    element = typeof(string);
                    break;
                case H5T.class_t.COMPOUND:
                    element = typeof(CompoundFieldDefinition);
                    break;
            }
            if (element == null || dims <= 0)
                return element;
            return dims == 1 ? element.MakeArrayType() : element.MakeArrayType(dims);
        }

        /// <summary>
        /// True when values of T can be read from the HDF5 type without conversion (bool matches a 1-byte integer).
        /// </summary>
        public static bool TypeMatch<T>(long typeId)
        {
            Type stored = TypeConvert(typeId, 0);
            if (stored == null)
                return false;
            if (typeof(T) == typeof(bool))
                return stored == typeof(byte) || stored == typeof(sbyte);
            return stored == typeof(T);
        }

        /// <summary>
        /// Makes a new HDF5 type for a .NET element type; strings are fixed-length of maxStrSize bytes.
        /// </summary>
        internal static long CreateType(Type type, int maxStrSize)
        {
            if (type == typeof(string))
            {
                long str = H5T.copy(H5T.C_S1);
                H5T.set_size(str, (IntPtr)Math.Max(1, maxStrSize));
                return str;
            }
            return H5T.copy(NativeType(type));
        }

        internal static long NativeType(Type type)
        {
            if (type == typeof(byte)) return H5T.NATIVE_UINT8;
            if (type == typeof(sbyte)) return H5T.NATIVE_INT8;
            if (type == typeof(bool)) return H5T.NATIVE_HBOOL;
            if (type == typeof(short)) return H5T.NATIVE_INT16;
            if (type == typeof(ushort)) return H5T.NATIVE_UINT16;
            if (type == typeof(int)) return H5T.NATIVE_INT32;
            if (type == typeof(uint)) return H5T.NATIVE_UINT32;
            if (type == typeof(long)) return H5T.NATIVE_INT64;
            if (type == typeof(ulong)) return H5T.NATIVE_UINT64;
            if (type == typeof(float)) return H5T.NATIVE_FLOAT;
            if (type == typeof(double)) return H5T.NATIVE_DOUBLE;
            throw new NotSupportedException("No HDF5 type for " + type);
        }

        public void Dispose()
        {
            if (TypeId >= 0)
                H5T.close(TypeId);
            TypeId = -1;
        }
    }
}
