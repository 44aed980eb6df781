/*
 * Wraps an open HDF5 attribute id together with its dataspace, file datatype and native memory
 * type. Each of these is fetched on first access and cached in a field, where -1 or null means not
 * yet opened. Open finds the object by path and opens the attribute on it. The Create overloads
 * build a dataspace and datatype, create the attribute and hand both to the new wrapper, which
 * then owns them. Dispose closes every id the wrapper holds and marks it closed, so a second
 * Dispose does nothing.
 */
using System;
using HDF.PInvoke;

namespace H5Assist.Identifiers
{
    /// <summary>
    /// An open attribute with its dataspace and datatype, closed on Dispose.
    /// </summary>
    public class H5AttributeID : IDisposable
    {
        /// <summary>
        /// -1 marks an id not yet obtained; Dispose closes only ids of zero or more.
        /// </summary>
        private long _spaceId = -1;
        private long _nativeTypeId = -1;
        private H5DataTypeID _dataType;

        public long AttributeId { get; private set; }
        public string ObjectName { get; }
        public string AttributeName { get; }

        private H5AttributeID(long attributeId, string objectName, string attributeName)
        {
            AttributeId = attributeId;
            ObjectName = objectName;
            AttributeName = attributeName;
        }

        public long SpaceId
        {
            get
            {
                if (_spaceId < 0)
                    _spaceId = H5A.get_space(AttributeId);
                return _spaceId;
            }
        }

        /// <summary>
        /// The datatype stored in the file.
        /// </summary>
        public H5DataTypeID DataType
        {
            get
            {
                if (_dataType == null)
                    _dataType = new H5DataTypeID(H5A.get_type(AttributeId));
                return _dataType;
            }
        }

        /// <summary>
        /// Fills in the ids that a read into memory needs. The native type is derived from the file
        /// type once and kept until Dispose.
        /// </summary>
        public void GetNativeIDs(out long attributeId, out long nativeTypeId, out long spaceId)
        {
            if (_nativeTypeId < 0)
                _nativeTypeId = H5T.get_native_type(DataType.TypeId, H5T.direction_t.DEFAULT);
            attributeId = AttributeId;
            nativeTypeId = _nativeTypeId;
            spaceId = SpaceId;
        }

        public static H5AttributeID Open(long fileId, string objectName, string attributeName)
        {
            long objId = H5O.open(fileId, objectName);
            if (objId < 0)
                throw new Exception("Could not open " + objectName);
            long attId = H5A.open(objId, attributeName);
            // The object id is only needed to reach the attribute, so it is closed at once; the
            // attribute stays open on its own.
            H5O.close(objId);
            if (attId < 0)
                throw new Exception("Could not open attribute " + attributeName + " on " + objectName);
            return new H5AttributeID(attId, objectName, attributeName);
        }

        /// <summary>
        /// Creates an array attribute of the given dimensions on an open object.
        /// </summary>
        public static H5AttributeID Create(long objectId, string attributeName, Type type, ulong[] dims, int maxStrSize)
        {
            return Create(objectId, attributeName, type, H5S.create_simple(dims.Length, dims, null), maxStrSize);
        }

        /// <summary>
        /// Creates a single-value attribute on an open object.
        /// </summary>
        public static H5AttributeID CreateScalar(long objectId, string attributeName, Type type, int maxStrSize)
        {
            return Create(objectId, attributeName, type, H5S.create(H5S.class_t.SCALAR), maxStrSize);
        }

        /// <summary>
        /// Takes ownership of spaceId: it is closed if making the type or the attribute fails, and
        /// otherwise kept in the new wrapper along with the type, so Dispose closes both.
        /// ObjectName is left empty because only the object id is known here.
        /// </summary>
        private static H5AttributeID Create(long objectId, string attributeName, Type type, long spaceId, int maxStrSize)
        {
            long typeId;
            try
            {
                typeId = H5DataTypeID.CreateType(type, maxStrSize);
            }
            catch
            {
                H5S.close(spaceId);
                throw;
            }
            long attId = H5A.create(objectId, attributeName, typeId, spaceId);
            if (attId < 0)
            {
                H5S.close(spaceId);
                H5T.close(typeId);
                throw new Exception("Could not create attribute " + attributeName);
            }
            var attr = new H5AttributeID(attId, string.Empty, attributeName);
            attr._spaceId = spaceId;
            attr._dataType = new H5DataTypeID(typeId);
            return attr;
        }

        public void Dispose()
        {
            if (AttributeId < 0)
                return;
            if (_nativeTypeId >= 0) H5T.close(_nativeTypeId);
            if (_spaceId >= 0) H5S.close(_spaceId);
            _dataType?.Dispose();
            H5A.close(AttributeId);
            _nativeTypeId = _spaceId = -1;
            AttributeId = -1;
        }
    }
}
