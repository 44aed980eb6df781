/*
 * Holds an open dataset id and the ids derived from it: dataspace, file datatype, native memory
 * type and creation property list. Each is opened only when first read, and Dispose closes all of
 * them. Open finds an existing dataset and can fetch some ids at once or give the dataset its own
 * chunk cache. The Create paths build a dataspace and a creation list, create the dataset and pass
 * the new dataspace and datatype into the wrapper, which owns them from then on. The private
 * Create and CreateExtendible take ownership of a datatype id the caller has just made.
 */
using System;
using HDF.PInvoke;

namespace H5Assist.Identifiers
{
    /// <summary>
    /// An open dataset with its dataspace, datatype and creation property list (each opened when first needed,
    /// all closed on Dispose).
    /// </summary>
    public class H5DatasetID : IDisposable
    {
        private long _spaceId = -1;
        private long _createPlistId = -1;
        private long _nativeTypeId = -1;
        private H5DataTypeID _dataType;

        public long DatasetId { get; private set; }
        public string DatasetName { get; }

        private H5DatasetID(long datasetId, string datasetName)
        {
            DatasetId = datasetId;
            DatasetName = datasetName;
        }

        public long SpaceId
        {
            get
            {
                if (_spaceId < 0)
                    _spaceId = H5D.get_space(DatasetId);
                return _spaceId;
            }
            // The setter lets a caller swap in a new dataspace after the extent changes, as
            // CompoundWriter does after set_extent. The caller must close the old id first,
            // because only the id stored here is closed on Dispose.
            set { _spaceId = value; }
        }

        /// <summary>
        /// The datatype stored in the file.
        /// </summary>
        public H5DataTypeID DataType
        {
            get
            {
                if (_dataType == null)
                    _dataType = new H5DataTypeID(H5D.get_type(DatasetId));
                return _dataType;
            }
        }

        public long CreatePropertyListId
        {
            get
            {
                if (_createPlistId < 0)
                    _createPlistId = H5D.get_create_plist(DatasetId);
                return _createPlistId;
            }
        }

        /// <summary>
        /// The ids for a read into memory: dataset, native memory type (compound records keep the file layout) and dataspace.
        /// </summary>
        public void GetNativeIDs(out long datasetId, out long nativeTypeId, out long spaceId)
        {
            if (_nativeTypeId < 0)
            {
                // Compound types are copied as stored rather than converted to a native type, so
                // record size and field offsets stay those of the file and match byte buffers laid
                // out from the file's compound definition.
                if (H5T.get_class(DataType.TypeId) == H5T.class_t.COMPOUND)
                    _nativeTypeId = H5T.copy(DataType.TypeId);
                else
                    _nativeTypeId = H5T.get_native_type(DataType.TypeId, H5T.direction_t.DEFAULT);
            }
            datasetId = DatasetId;
            nativeTypeId = _nativeTypeId;
            spaceId = SpaceId;
        }

        /// <summary>
        /// Opens a dataset; read/write/propertyList open its datatype, dataspace and creation list at once
        /// (otherwise on first use). A positive cache size sets the dataset's chunk cache.
        /// </summary>
        public static H5DatasetID Open(long fileId, string datasetName, bool read = true, bool write = true, bool propertyList = false, int cacheSizeBytes = 0)
        {
            long dapl = H5P.DEFAULT;
            if (cacheSizeBytes > 0)
            {
                dapl = H5P.create(H5P.DATASET_ACCESS);
                // Uses 521 hash slots and the given byte budget for cached chunks. The 0.75
                // preemption weight leans toward evicting chunks that have already been fully read
                // or written.
                H5P.set_chunk_cache(dapl, (IntPtr)521, (IntPtr)cacheSizeBytes, 0.75);
            }
            long id = H5D.open(fileId, datasetName, dapl);
            // The access list is needed only for the open call, so it is closed whether or not the
            // open succeeded.
            if (dapl != H5P.DEFAULT)
                H5P.close(dapl);
            if (id < 0)
                throw new Exception("Could not open dataset " + datasetName);
            var dataset = new H5DatasetID(id, datasetName);
            // The discards only trigger the lazy getters, so these ids are opened now and a
            // failure shows up at Open rather than at first use.
            if (read)
                _ = dataset.DataType;
            if (write)
                _ = dataset.SpaceId;
            if (propertyList)
                _ = dataset.CreatePropertyListId;
            return dataset;
        }

        /// <summary>
        /// A fixed-size dataset, chunked and deflate-compressed.
        /// </summary>
        public static H5DatasetID CreateBasic(long fileId, string datasetName, Type type, ulong[] dims, ulong[] chunkDims, int maxStrSize)
        {
            return Create(fileId, datasetName, H5DataTypeID.CreateType(type, maxStrSize), dims, dims, chunkDims);
        }

        /// <summary>
        /// A fixed-size contiguous dataset without compression.
        /// </summary>
        public static H5DatasetID CreateBasicUncompressed(long fileId, string datasetName, Type type, ulong[] dims)
        {
            return Create(fileId, datasetName, H5DataTypeID.CreateType(type, 0), dims, dims, null);
        }

        /// <summary>
        /// An empty dataset, unlimited in every dimension, chunked and deflate-compressed.
        /// </summary>
        public static H5DatasetID CreateExtendible(long fileId, string datasetName, Type type, ulong[] chunkDims, int maxStrSize)
        {
            return CreateExtendible(fileId, datasetName, H5DataTypeID.CreateType(type, maxStrSize), chunkDims);
        }

        /// <summary>
        /// An empty extendible dataset of compound records.
        /// </summary>
        public static H5DatasetID CreateCompound(long fileId, string datasetName, CompoundTypeDefinition compoundType, ulong[] chunkDims)
        {
            return CreateExtendible(fileId, datasetName, compoundType.CreateType(), chunkDims);
        }

        private static H5DatasetID CreateExtendible(long fileId, string datasetName, long typeId, ulong[] chunkDims)
        {
            // dims stays all zero, so the dataset starts empty and grows through set_extent up to
            // the unlimited maximum in each dimension.
            ulong[] dims = new ulong[chunkDims.Length];
            ulong[] maxDims = new ulong[chunkDims.Length];
            for (int i = 0; i < maxDims.Length; i++)
                maxDims[i] = H5S.UNLIMITED;
            return Create(fileId, datasetName, typeId, dims, maxDims, chunkDims);
        }

        private static H5DatasetID Create(long fileId, string datasetName, long typeId, ulong[] dims, ulong[] maxDims, ulong[] chunkDims)
        {
            long spaceId = H5S.create_simple(dims.Length, dims, maxDims);
            long dcpl = H5P.create(H5P.DATASET_CREATE);
            // A null chunk shape gives a contiguous dataset. Chunked datasets get deflate level 1,
            // the fastest zlib setting.
            if (chunkDims != null)
            {
                H5P.set_chunk(dcpl, chunkDims.Length, chunkDims);
                H5P.set_deflate(dcpl, 1);
            }
            long id = H5D.create(fileId, datasetName, typeId, spaceId, H5P.DEFAULT, dcpl, H5P.DEFAULT);
            H5P.close(dcpl);
            // On failure the dataspace and the passed-in type are closed here, since no wrapper
            // exists yet to own them.
            if (id < 0)
            {
                H5S.close(spaceId);
                H5T.close(typeId);
                throw new Exception("Could not create dataset " + datasetName);
            }
            var dataset = new H5DatasetID(id, datasetName);
            dataset._spaceId = spaceId;
            dataset._dataType = new H5DataTypeID(typeId);
            return dataset;
        }

        public void Dispose()
        {
            if (DatasetId < 0)
                return;
            // Derived ids are closed before the dataset itself, then all are set to -1 so that a
            // repeated Dispose returns early.
            if (_nativeTypeId >= 0) H5T.close(_nativeTypeId);
            if (_createPlistId >= 0) H5P.close(_createPlistId);
            if (_spaceId >= 0) H5S.close(_spaceId);
            _dataType?.Dispose();
            H5D.close(DatasetId);
            _nativeTypeId = _createPlistId = _spaceId = -1;
            DatasetId = -1;
        }
    }
}
