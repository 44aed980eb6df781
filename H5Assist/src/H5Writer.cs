/*
 * Writes to HDF5 files through the HDF.PInvoke bindings, extending H5Reader so the write methods
 * can reuse its lookups, dimension queries and read routines. A writer opens or creates a disk
 * file, or an in-memory file through the core driver, and keeps its handle in FileId, which every
 * later call shares until the object is disposed. Whole datasets are written after
 * WriteDatasetPreCheck builds the parent groups and removes any object of the same name, with
 * chunk shapes from OptimalChunking. Appends and inserts instead open an existing dataset and
 * write through a hyperslab. Strings are stored as fixed-width ASCII byte blocks, and the
 * direct-chunk routines compress tiles themselves before handing them to HDF5.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;

using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

using HDF.PInvoke;
using H5Assist.Identifiers;
using H5Assist.Chunking;
using Utility.Extensions;
using Utility.Files;
using Utility.Memory;
using Utility.Progress;

namespace H5Assist
{
    /// <summary>
    /// Provides methods for writing to an existing HDF5 file (or to create a new file and then write to it).
    /// IMPORTANT NOTE - Since the HDF5 file-format is a type of database, make sure to dispose of this object when you are finished
    /// either by explicitly calling Dispose, or by wrapping it in a using statement
    /// </summary> 
    public class H5Writer : H5Reader
    {
        /// <summary>
        /// When true (the default value), writing a dataset will automatically break it into smaller chunks with compression turned on.
        /// </summary>
        public bool UseCompression;

        /// <summary>
        /// Opens an existing file for read and write, or creates it when it is absent. On the
        /// create path any missing directory along the path is made first, because H5F.create does
        /// not create directories.
        /// </summary>
        public H5Writer(string fileName)
        {
            if (!Paths.FileExistsLong(fileName))
            {
                // For a bare file name such as data.h5, GetDirectoryName returns an empty string,
                // and the IsNullOrEmpty test then keeps CreateDirectory from being called with it.
                string newDir = Path.GetDirectoryName(fileName);
                if (!Directory.Exists(newDir) && !string.IsNullOrEmpty(newDir))
                {
                    Directory.CreateDirectory(newDir);
                }
                FileId = H5F.create(fileName, H5F.ACC_TRUNC, H5P.DEFAULT, H5P.DEFAULT);
            }
            else
            {
                FileId = H5F.open(fileName, H5F.ACC_RDWR);
            }
            _filename = fileName;

            UseCompression = true;
        }

        /// <summary>
        /// Private constructor behind OpenWithPermissions and the overwrite constructor. In
        /// read/write mode it opens or creates the file but, unlike the public constructor, creates
        /// no directories. In read-only mode a missing file throws instead of being created.
        /// </summary>
        private H5Writer(string fileName, bool openReadWriteMode)
        {
            if (openReadWriteMode)
            {
                if (!Paths.FileExistsLong(fileName))
                {
                    FileId = H5F.create(fileName, H5F.ACC_TRUNC, H5P.DEFAULT, H5P.DEFAULT);
                }
                else
                {
                    FileId = H5F.open(fileName, H5F.ACC_RDWR);
                }
            }
            else
            {
                if (Paths.FileExistsLong(fileName))
                {
                    FileId = H5F.open(fileName, H5F.ACC_RDONLY);
                }
                else
                {
                    throw new Exception("Operation failed, does " + fileName + " exist?");
                }                
            }
            _filename = fileName;

            UseCompression = true;
        }

        /// <summary>
        /// As the private read/write constructor, but an existing file is first replaced by an empty one when overwrite is true.
        /// </summary>
        public H5Writer(string fileName, bool openReadWriteMode, bool overwrite)
            : this(PrepareOverwrite(fileName, overwrite), openReadWriteMode)
        {
        }

        /// <summary>
        /// Runs as the argument of the chained constructor call, so the old file is deleted before
        /// the private constructor checks for it and takes the create path. It returns the name
        /// unchanged so that it can sit inside the this(...) call.
        /// </summary>
        private static string PrepareOverwrite(string fileName, bool overwrite)
        {
            if (overwrite && Paths.FileExistsLong(fileName))
                File.Delete(fileName);
            return fileName;
        }

        /// <summary>
        /// Used only by CreateInMemory, which fills FileId, _filename and UseCompression itself
        /// through an object initializer.
        /// </summary>
        private H5Writer()
        {
        }

        #region Creation Routines

        /// <summary>
        /// Makes a file that lives only in memory through HDF5's core driver. bufferSizeIncrements
        /// is the number of bytes by which the in-memory image grows each time it fills, and it
        /// must be positive. The identifier serves as the file name; when none is given, a new GUID
        /// is used so that separate calls get distinct names.
        /// </summary>
        public static H5Writer CreateInMemory(int bufferSizeIncrements = 1024, string identifier = "")
        {
            if (string.IsNullOrEmpty(identifier))
            {
                identifier = Guid.NewGuid().ToString();
            }

            // The increment is rejected before any HDF5 object is created.
            if (bufferSizeIncrements <= 0)
            {
                throw new ArgumentOutOfRangeException("Bad value for bufferSizeIncrements");
            }

            // Configure file access to use the "CORE driver" so that it is in-memory. 
            long fileAccess = H5P.create(H5P.FILE_ACCESS);
            // The third argument, zero, turns off the backing store, so nothing is written to disk
            // when the file is closed. A negative return from HDF5 signals failure.
            if (H5P.set_fapl_core(fileAccess, new IntPtr(bufferSizeIncrements), 0) < 0)
            {
                throw new Exception("Error setting File Access Property List");
            }

            // Create in-memory file and return it. We don't need to keep the reference around as HDF keeps track of it.
            // "creates" an in-memory file
            long fileId = H5F.create(identifier, H5F.ACC_TRUNC, H5P.DEFAULT, fileAccess);
            // H5F.create returns a negative identifier on failure.
            if (fileId < 0)
            {
                throw new Exception("Error creating in-memory file.");
            }
            // The property list is only needed while the file is created, so it is closed once the
            // file identifier exists.
            H5P.close(fileAccess);

            H5Writer writer = new H5Writer()
            {
                _filename = identifier,
                UseCompression = true,
                FileId = fileId,
            };

            return writer;
        }

        /// <summary>
        /// This method supercedes obsolete OpenAndWriteAttributes and OpenAndReadAttributes
        /// </summary>
        public static H5Writer OpenWithPermissions(string fileName, bool openReadWriteMode)
        {
            // Read-only mode requires the file to exist, while read/write mode creates it when it
            // is missing.
            return new H5Writer(fileName, openReadWriteMode);
        }

        #endregion

        #region Copy Squeeze Routines

        /// <summary>
        /// Re-save the file removing any unused space.  Most useful after deleting values
        /// </summary>
        public static void Squeeze(string sourceFile, string destFile)
        {
            // The destination is removed first so that the H5Writer below creates a fresh, empty
            // file. File.Delete does nothing when the file does not exist.
            File.Delete(destFile);
            using (H5Reader reader = new H5Reader(sourceFile))
            {
                using (H5Writer writer = new H5Writer(destFile))
                {
                    // Only names directly under the root are listed. Each top-level group is
                    // handed to the reader's CopyTo, then each top-level dataset, and finally the
                    // root's attributes are copied, so the contents are rewritten into a new file.
                    string[] groupNames = reader.GetGroupNames("/").ToArray();
                    foreach (string groupName in groupNames)
                    {
                        reader.CopyTo(writer, groupName, groupName);
                    }

                    string[] datasetNames = reader.GetDatasetNames("/").ToArray();
                    foreach (string name in datasetNames)
                    {
                        reader.CopyTo(writer, name, name);
                    }

                    reader.CopyAttributesTo(writer, "/", "/");
                }
            }
        }

        /// <summary>
        /// Re-save the file removing any unused space.  Most useful after deleting values
        /// </summary>
        public static void Squeeze(string filename)
        {
            // Path.GetTempPath ends with a directory separator, so plain concatenation yields a
            // usable path. The squeezed copy is written there first, then it replaces the original
            // and the temporary file is removed.
            string tempFile = Path.GetTempPath() + Guid.NewGuid().ToString() + ".h5";
            Squeeze(filename, tempFile);
            File.Delete(filename);
            File.Copy(tempFile, filename);
            File.Delete(tempFile);
        }

        #endregion

        #region Miscellaneous Routines

        public static bool IsHDF5File(string filename)
        {
            // H5F.is_hdf5 returns a positive value for an HDF5 file, zero for a file that is not
            // one, and a negative value on error. Both of the last two cases give false.
            int result = H5F.is_hdf5(filename);
            if (result > 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Explicity creates a path within a HDF5 file.  Will create sub-groups as necessary
        /// </summary>
        public void CreateGroup(string absolutePath)
        {
            // Walks the path one segment at a time, building the parent prefix, and creates each
            // missing level. For /a/b/c with only /a present, /a is kept, then /a/b and /a/b/c are
            // created in that order, so each new group has a parent that already exists.
            string[] parts = absolutePath.Split(new char[] { '/' });
            StripEmpty(ref parts);
            string parent = "/";
            for (int i = 0; i < parts.Length; i++)
            {
                if (ExistsAsGroup(parent + parts[i]))
                {
                    parent = parent + parts[i] + "/";
                }
                else
                {
                    // The identifier returned by H5GroupID.Create is held only long enough to
                    // dispose of it; the group itself stays in the file.
                    using (var g = H5Assist.Identifiers.H5GroupID.Create(this.FileId, parent + parts[i]))
                    {
                        parent = parent + parts[i] + "/";
                    }
                }
            }
        }

        /// <summary>
        /// Create a link to a group in another file
        /// </summary>
        public void CreateExternalLink(string externFile, string externPath, string localPath)
        {
            // Adds a link at localPath in this file that points to externPath inside externFile.
            // HDF5 resolves the target file only when the link is followed.
            H5L.create_external(externFile, externPath, this.FileId, localPath, H5P.DEFAULT, H5P.DEFAULT);
        }

        public void RenameGroup(string currentGroupName, string newGroupName)
        {
            // Moves the link within the same file, so the object's data stays where it is and only
            // its name changes. Rename below copies the object instead.
            H5L.move(this.FileId, currentGroupName, this.FileId, newGroupName, H5P.DEFAULT, H5P.DEFAULT);
        }

        #endregion

        #region Delete and Clean Methods

        public void Delete(string groupOrDatasetName)
        {
            // Names that do not exist are ignored. Deleting removes only the link; HDF5 does not
            // give the storage back, and Squeeze can be used to rewrite the file without it.
            if (ObjectExists(groupOrDatasetName))
            {
                H5L.delete(this.FileId, groupOrDatasetName, H5P.DEFAULT);
            }
        }

        public void CleanGroup(string groupName)
        {
            // A missing group is a no-op. Only the direct children of the group are removed; the
            // group itself is kept.
            if (!ExistsAsGroup(groupName))
            {
                return;
            }
            // The names are copied into an array before any deletion, so links are not removed
            // while HDF5 is still listing them.
            string[] groupNames = GetGroupNames(groupName).ToArray();            
            foreach(string subGroup in groupNames)
            {
                Delete(groupName + "/" + subGroup);
            }
            string[] datasets = GetDatasetNames(groupName).ToArray();
            foreach (string dataset in datasets)
            {
                Delete(groupName + "/" + dataset);
            }
        }


        public void CleanGroup(string groupName, IList<string> keepList)
        {
            if (!ExistsAsGroup(groupName))
            {
                return;
            }
            string[] groupNames = GetGroupNames(groupName).ToArray();
            foreach (string subGroup in groupNames)
            {
                // keepList is compared against the bare child name, not the full path, so an entry
                // such as Results protects groupName/Results.
                if (!keepList.Contains(subGroup))
                {
                    Delete(groupName + "/" + subGroup);
                }
            }
            string[] datasets = GetDatasetNames(groupName).ToArray();
            foreach (string dataset in datasets)
            {
                if (!keepList.Contains(dataset))
                {
                    Delete(groupName + "/" + dataset);
                }
            }
        }

        private void DeleteAttributeIfExists(long objectId, string attributeName)
        {
            // H5A.exists returns a positive value when the attribute is present, zero when it is
            // absent and a negative value on error, so only a definite positive leads to deletion.
            if (H5A.exists(objectId, attributeName) > 0)
            {
                H5A.delete(objectId, attributeName);
            }
        }

        #endregion

        #region Write Attributes

        private void WriteAttributePreCheck(string objectName, string attributeName)
        {            
            // Logging and the existence check each run only when their bit is set in LogLevel.
            if ((LogLevel & LogType.WriteAttribute) != LogType.Blank)
            {
                LogAttributeOperation<object>(objectName, attributeName, "WriteAttributePreCheck");
            }
            if ((LogLevel & LogType.SafetyChecks) != LogType.Blank)
            {
                EnsureObjectExists(objectName, "WriteAttributePreCheck");
            }
        }

        /// <summary>
        /// Writes a single value as a scalar attribute. Any existing attribute of the same name is
        /// removed first because HDF5 will not create an attribute over an existing one, and the
        /// new value may differ in type or string length.
        /// </summary>
        public void WriteAttribute<T>(string objectName, string attributeName, T value)
        {
            try
            {
                WriteAttributePreCheck(objectName, attributeName);

                using (var obj = new H5ObjectID(this.FileId, objectName))
                {
                    DeleteAttributeIfExists(obj.ObjectId, attributeName);

                    bool isString = typeof(T) == typeof(string);

                    // A null value is stored as an empty string. This cast only works when T is
                    // string; for any other type it throws, and the catch below passes the error
                    // on.
                    if (value == null)
                    {
                        value = (T)(object)string.Empty;
                    }

                    int maxstrSize = 0;
                    if (isString)
                    {
                        // String attributes have a fixed length equal to the value's character
                        // count. An empty string is given length 1, so it is stored as a single
                        // zero byte that matches the one-byte buffer built below.
                        maxstrSize = ((string)(object)value).Length;
                        if (maxstrSize == 0)
                        {
                            maxstrSize = 1;
                        }
                    }

                    using (var attr = H5AttributeID.CreateScalar(obj.ObjectId, attributeName, typeof(T), maxstrSize))
                    {
                        if (isString)
                        {
                            // ASCIIEncoding turns each character outside ASCII into one '?' byte,
                            // so the byte count stays equal to maxstrSize.
                            var encoding = new ASCIIEncoding();
                            var bytes = encoding.GetBytes((string)(object)value);
                            if (bytes.Length == 0)
                            {
                                bytes = new byte[1];
                            }
                            H5AWriteInternal(attr, bytes);
                        }
                        else
                        {
                            // A non-string value is wrapped in a one-element array, so scalars go
                            // through the same pinned-array write path as arrays.
                            H5AWriteInternal(attr, new T[] { value });
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are written to the console and rethrown, so callers of this overload
                // see a failed write.
                Console.WriteLine("WRITE ATTR ERROR: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// One-dimensional attribute whose dataspace has a single dimension of values.Length.
        /// String arrays are written as fixed-width blocks as wide as the longest string, built by
        /// GetBytes.
        /// </summary>
        public void WriteAttribute<T>(string objectName, string attributeName, T[] values)
        {
            try
            {
                ThrowIfNull(values, objectName, attributeName);

                WriteAttributePreCheck(objectName, attributeName);

                using (var obj = new H5ObjectID(this.FileId, objectName))
                {
                    DeleteAttributeIfExists(obj.ObjectId, attributeName);

                    ulong[] dims = new ulong[] { (ulong)values.Length };

                    bool isString = typeof(T) == typeof(string);

                    int maxstrSize = 0;
                    if (isString)
                    {
                        maxstrSize = GetMaxStringSize((string[])(object)values);
                    }

                    using (var attr = H5AttributeID.Create(obj.ObjectId, attributeName, typeof(T), dims, maxstrSize))
                    {
                        if (isString)
                        {
                            H5AWriteInternal(attr, GetBytes(((string[])(object)values), maxstrSize));
                        }
                        else
                        {
                            H5AWriteInternal(attr, values);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("WRITE ATTR ERROR: " + ex.Message);
                throw;
            }
        }

        /// <summary>
        /// Two-dimensional form of the attribute writer, with the same delete-then-create order.
        /// Unlike the two overloads above it has no catch block, so failures reach the caller
        /// without being written to the console.
        /// </summary>
        public void WriteAttribute<T>(string objectName, string attributeName, T[,] values)
        {
            ThrowIfNull(values, objectName, attributeName);

            WriteAttributePreCheck(objectName, attributeName);

            using (var obj = new H5ObjectID(this.FileId, objectName))
            {
                DeleteAttributeIfExists(obj.ObjectId, attributeName);

                ulong[] dims = new ulong[] { (ulong)values.GetLength(0), (ulong)values.GetLength(1) };

                var isString = typeof(T) == typeof(string);

                int setSize = 0;
                if (isString)
                {
                    // For strings, the width is the longest string across the whole matrix, at
                    // least 1. GetBytes then lays out each row as columns times that width in
                    // bytes.
                    setSize = GetMaxStringSize((string[,])(object)values);
                }

                using (var attr = H5AttributeID.Create(obj.ObjectId, attributeName, typeof(T), dims, setSize))
                {
                    if (isString)
                    {
                        H5AWriteInternal(attr, GetBytes((string[,])(object)values, setSize));
                    }
                    else
                    {
                        H5AWriteInternal(attr, values);
                    }
                }
            }
        }

        /// <summary>
        /// Stores an enum as the string produced by DiskNameAttribute.Serialize. A null or empty
        /// result is treated as a value without a disk name and raises an ArgumentException instead
        /// of writing an empty attribute.
        /// </summary>
        public void WriteEnum<T>(string objectName, string attributeName, T value)
            where T : struct, Enum
        {
            var str = DiskNameAttribute.Serialize(value, "");
            if (string.IsNullOrEmpty(str))
            {
                throw new ArgumentException($"{value} does not appear to implement the DiskNameAttribute attribute for serialization.");
            }
            this.WriteAttribute(objectName, attributeName, str);
        }

        /// <summary>
        /// An attribute that is absent on the object is ignored.
        /// </summary>
        public void DeleteAttribute(string objectName, string attributeName)
        {
            using (var obj = new H5ObjectID(this.FileId, objectName))
            {
                this.DeleteAttributeIfExists(obj.ObjectId, attributeName);
            }
        }

        /// <summary>
        /// Writes an attribute to a group or object.
        /// </summary>
        private void H5AWriteInternal<T>(long attributeId, long typeId, T[] buffer)
        {
            // PinPointer's callback receives the pointer that is passed to H5A.write, and typeId
            // tells HDF5 how to read that memory, so the buffer has to match the attribute's type
            // and size.
            PinPointer(buffer, (ptr) =>
            {
                int status = H5A.write(attributeId, typeId, ptr);
            });
        }

        private void H5AWriteInternal<T>(long attributeId, long typeId, T[,] buffer)
        {
            PinPointer(buffer, (ptr) =>
            {
                int status = H5A.write(attributeId, typeId, ptr);
            });
        }

        /// <summary>
        /// Convenience overloads that take the attribute and type identifiers from an
        /// H5AttributeID.
        /// </summary>
        private void H5AWriteInternal<T>(H5AttributeID attr, T[] buffer)
        {
            H5AWriteInternal(attr.AttributeId, attr.DataType.TypeId, buffer);
        }

        private void H5AWriteInternal<T>(H5AttributeID attr, T[,] buffer)
        {
            H5AWriteInternal(attr.AttributeId, attr.DataType.TypeId, buffer);
        }

        #endregion

        #region Write Datasets

        /// <summary>
        /// Every whole-dataset writer calls this first. It builds the chain of parent groups, then
        /// removes any existing dataset or group with the same name, so a write replaces the old
        /// object instead of failing. For /a/b/c, the groups /a and /a/b are created first.
        /// </summary>
        private void WriteDatasetPreCheck(string datasetName, [CallerMemberName] string callerName = "")
        {
            CreateGroup(GetOneLevelUp(datasetName));
            if (ExistsAsDataset(datasetName) || ExistsAsGroup(datasetName))
            {
                Delete(datasetName);
            }
        }

        /// <summary>
        /// Appends and inserts work on a dataset that already exists. The existence check runs only
        /// when the SafetyChecks bit is set.
        /// </summary>
        private void AppendDatasetPreCheck(string datasetName, [CallerMemberName] string callerName = "")
        {
            if ((LogLevel & LogType.SafetyChecks) != LogType.Blank)
            {
                EnsureDatasetExists(datasetName, callerName);
            }
        }

        /// <summary>
        /// Inserts share the append checks.
        /// </summary>
        private void InsertDatasetPreCheck(string datasetName, [CallerMemberName] string callerName = "")
        {
            AppendDatasetPreCheck(datasetName, callerName);
        }

        /// <summary>
        /// Writes a whole 1D array as a new chunked dataset. The chunk length comes from
        /// OptimalChunking, which keeps one chunk within DefaultMaxChunkSizeBytes. Strings are
        /// converted to fixed-width ASCII blocks as wide as the longest string.
        /// </summary>
        public void WriteArray<T>(string datasetName, T[] values)
        {
            ThrowIfNull(values, datasetName);

            WriteDatasetPreCheck(datasetName, "WriteArray");

            ulong[] dims = new ulong[] { (ulong)values.Length };

            ulong[] chunkDims = OptimalChunking(values);

            bool isString = typeof(T) == typeof(string);

            int maxstrSize = 0;
            if (isString)
            {
                maxstrSize = GetMaxStringSize((string[])(object)values);
            }

            using (var dataset = H5DatasetID.CreateBasic(FileId, datasetName, typeof(T), dims, chunkDims, maxstrSize))
            {
                if (isString)
                {
                    // The string path writes bytes, not strings. Because the dataset type was
                    // created with maxstrSize, HDF5 reads each run of maxstrSize bytes as one
                    // element.
                    H5DWriteInternal(dataset, GetBytes(((string[])(object)values), maxstrSize));
                }
                else
                {
                    H5DWriteInternal(dataset, values);
                }
            }
        }

        /// <summary>
        /// 2D version. Each chunk keeps full rows and holds as many of them as fit in
        /// DefaultMaxChunkSizeBytes.
        /// </summary>
        public void WriteArray<T>(string datasetName, T[,] values)
        {
            ThrowIfNull(values, datasetName);

            WriteDatasetPreCheck(datasetName, "WriteArray");

            ulong[] dims = new ulong[] { (ulong)values.GetLength(0), (ulong)values.GetLength(1) };

            ulong[] chunkDims = OptimalChunking(values);

            bool isString = typeof(T) == typeof(string);

            int setSize = 0;
            if (isString)
            {
                setSize = GetMaxStringSize((string[,])(object)values);
            }

            using (var dataset = H5DatasetID.CreateBasic(FileId, datasetName, typeof(T), dims, chunkDims, setSize))
            {
                if (isString)
                {
                    H5DWriteInternal(dataset, GetBytes((string[,])(object)values, setSize));
                }
                else
                {
                    H5DWriteInternal(dataset, values);
                }
            }
        }

        /// <summary>
        /// 3D version. OptimalChunking either groups whole height-by-width slices or, when one
        /// slice reaches the byte limit, gives each chunk a single slice cut into bands of rows.
        /// </summary>
        public void WriteArray<T>(string datasetName, T[,,] values)
        {
            ThrowIfNull(values, datasetName);

            WriteDatasetPreCheck(datasetName, "WriteArray");

            ulong[] dims = new ulong[] { (ulong)values.GetLength(0), (ulong)values.GetLength(1), (ulong)values.GetLength(2) };

            ulong[] chunkDims = OptimalChunking(values);

            bool isString = typeof(T) == typeof(string);

            int maxstrSize = 0;
            if (isString)
            {
                maxstrSize = GetMaxStringSize((string[,,])(object)values);
            }

            using (var dataset = H5DatasetID.CreateBasic(FileId, datasetName, typeof(T), dims, chunkDims, maxstrSize))
            {
                if (isString)
                {
                    H5DWriteInternal(dataset, GetBytes((string[,,])(object)values, maxstrSize));
                }
                else
                {
                    H5DWriteInternal(dataset, values);
                }
            }
        }

        /// <summary>
        /// Since this is being written as a single dataset, compression cannot be applied and unless the values are really small, you will probably get a buffer-overflow in the low level HDF code.
        /// </summary>
        public void WriteUncompressed<T>(string datasetName, T[] values)
        {
            // Creates a contiguous, unchunked dataset sized to the array and writes it in one
            // call. String element types are rejected.
            ThrowIfNull(values, datasetName);

            WriteDatasetPreCheck(datasetName, "WriteUncompressed");

            ulong[] dims = new ulong[] { (ulong)values.Length };

            if (typeof(T) == typeof(string))
            {
                throw new NotSupportedException();
            }

            using (var dataset = H5DatasetID.CreateBasicUncompressed(FileId, datasetName, typeof(T), dims))
            {
                H5DWriteInternal(dataset, values);
            }
        }

        /// <summary>
        /// Creates an empty 2D dataset that can grow, with the given chunk shape. The trailing 0 is
        /// the string-size argument, which only the string variants set.
        /// </summary>
        public void Create2dExtendibleDataset(string datasetName, Type type, int numRowsPerChunk, int numColsPerChunk)
        {
            WriteDatasetPreCheck(datasetName, "Create2dExtendibleDataset");

            if (type == typeof(string))
            {
                throw new NotImplementedException();
            }

            ulong[] chunkSizes = new ulong[2];
            chunkSizes[0] = (ulong)numRowsPerChunk;
            chunkSizes[1] = (ulong)numColsPerChunk;

            // The dataset handle is disposed as soon as it is created; later appends reopen the
            // dataset by name.
            using (H5DatasetID.CreateExtendible(FileId, datasetName, type, chunkSizes, 0)) ;
        }

        public void Create2dExtendibleDataset<T>(string datasetName, int numRowsPerChunk, int numColsPerChunk)
        {
            Create2dExtendibleDataset(datasetName, typeof(T), numRowsPerChunk, numColsPerChunk);
        }

        public void Create1dExtendibleDataset<T>(string datasetName, int numElementsPerChunk)
        {
            Create1dExtendibleDataset(datasetName, typeof(T), numElementsPerChunk);
        }

        /// <summary>
        /// 1D growable dataset. Each append through AddElements extends it.
        /// </summary>
        public void Create1dExtendibleDataset(string datasetName, Type type, int numElementsPerChunk)
        {
            WriteDatasetPreCheck(datasetName, "Create1dExtendibleDataset");

            if (type == typeof(string))
            {
                throw new NotImplementedException();
            }

            ulong[] chunkDims = new ulong[1];
            chunkDims[0] = (ulong)numElementsPerChunk;

            using (H5DatasetID.CreateExtendible(FileId, datasetName, type, chunkDims, 0)) ;
        }

        /// <summary>
        /// Elements are fixed-length strings of maxStringSize bytes. Longer values are cut to that
        /// length when they are added through AddStringElements.
        /// </summary>
        public void Create1dExtendibleStringDataset(string datasetName, int numElementsPerChunk, int maxStringSize)
        {
            WriteDatasetPreCheck(datasetName, "Create1dExtendibleStringDataset");

            ulong[] chunkDims = new ulong[1];
            chunkDims[0] = (ulong)numElementsPerChunk;

            using (H5DatasetID.CreateExtendible(FileId, datasetName, typeof(string), chunkDims, maxStringSize)) ;
        }

        /// <summary>
        /// 2D counterpart: every cell has the same fixed width of maxStringSize bytes, and
        /// AddStringRows pads or cuts values to that width.
        /// </summary>
        public void Create2dExtendibleStringDataset(string datasetName, int numRowsPerChunk, int numColsPerChunk, int maxStringSize)
        {
            WriteDatasetPreCheck(datasetName, "Create2dExtendibleStringDataset");

            ulong[] chunkDims = new ulong[2];
            chunkDims[0] = (ulong)numRowsPerChunk;
            chunkDims[1] = (ulong)numColsPerChunk;

            using (H5DatasetID.CreateExtendible(FileId, datasetName, typeof(string), chunkDims, maxStringSize)) ;
        }

        /// <summary>
        /// Growable 3D dataset whose chunk shape is rows by columns by planes, in that order.
        /// </summary>
        public void Create3dExtendibleDataset(string datasetName, Type type, int numRowsPerChunk, int numColsPerChunk, int numPlanesPerChunk)
        {
            WriteDatasetPreCheck(datasetName, "Create3dExtendibleDataset");

            if (type == typeof(string))
            {
                throw new NotImplementedException();
            }

            ulong[] chunkDims = new ulong[3];
            chunkDims[0] = (ulong)numRowsPerChunk;
            chunkDims[1] = (ulong)numColsPerChunk;
            chunkDims[2] = (ulong)numPlanesPerChunk;

            using (H5DatasetID.CreateExtendible(FileId, datasetName, type, chunkDims, 0)) ;
        }

        /// <summary>
        /// This takes an array of strings and actually stores it as a single array of bytes.  This method is best used if the array is intended to be accessed as raw bytes.
        /// For most purposes, you would probably be better off writing an array of strings using AddElements (which can store Nx2 string arrays) or via a compound type.
        /// 
        /// This type of array is handy, however, if you want to recreate the string byte-for-byte.  Some languages will add a null character at the end of a string 
        /// so this is handy for that.
        /// </summary>
        public void AddStringElements(string datasetName, string[] values, int elementsToWrite = int.MinValue)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddStringElements");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                ulong[] block = new ulong[1];
                // int.MinValue marks an omitted count, in which case the whole array is appended.
                // An explicit count lets a larger, reused buffer supply only its first elements.
                if (elementsToWrite == int.MinValue)
                {
                    block[0] = (ulong)(values.Length);
                }
                else
                {
                    block[0] = (ulong)elementsToWrite;
                }
                // The write goes through the hyperslab that AppendElements builds for block
                // elements.
                using (var hyperslab = H5HyperslabID.AppendElements(dataset, block))
                {
                    // The string width is read from the dataset's stored type rather than from the
                    // values, so every value is padded or cut to the width chosen when the dataset
                    // was created.
                    int maxStringSize = dataset.DataType.GetSize();
                    byte[] bytes = GetBytes(values, maxStringSize);
                    H5DWriteInternal(dataset.DatasetId, dataset.DataType.TypeId, dataset.SpaceId, hyperslab.SpaceId, bytes);
                }
            }
        }

        /// <summary>
        /// A compound type is similiar to a struct, it allows you pass in a duplex or triplex of different integer and floating point types.
        /// </summary>
        public void Create1DCompoundDataset(string datasetName, int numElementsPerChunk, CompoundTypeDefinition compoundType)
        {
            // The chunk holds numElementsPerChunk elements of the compound type. Elements are
            // later added through AddCompoundElement or AddBuffer1D.
            WriteDatasetPreCheck(datasetName, "Create1DCompoundDataset");

            ulong[] chunkDims = new ulong[1];
            chunkDims[0] = (ulong)numElementsPerChunk;
            using (H5DatasetID.CreateCompound(FileId, datasetName, compoundType, chunkDims)) ;
        }

        /// <summary>
        /// Adds one element of a compound type
        /// </summary>
        public void AddCompoundElement(string datasetName, object[] row)
        {
            // Appends exactly one element. ByteifyObjects packs the row into the compound type's
            // byte layout, and the objects have to match the field types in order.
            ThrowIfNull(row, datasetName);

            AppendDatasetPreCheck(datasetName, "AddCompoundElement");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                ulong[] block = new ulong[1];
                block[0] = 1;
                using (var hyperslab = H5HyperslabID.AppendElements(dataset, block))
                {
                    H5DWriteInternal(dataset, hyperslab.SpaceId, ByteifyObjects(row, dataset.DataType));
                }
            }
        }

        public void AddBuffer1D(string datasetName, byte[] buffer)
        {
            ThrowIfNull(buffer, datasetName);

            AppendDatasetPreCheck(datasetName, "AddBuffer1D");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                // The element size is the sum of the field sizes. With fields of 4 and 8 bytes, a
                // 36-byte buffer holds 3 elements, while a 40-byte buffer throws.
                var dt = dataset.DataType.GetCompoundDataType();
                var typeSize = 0;
                foreach (var cfd in dt.Fields)
                {
                    typeSize += cfd.Size;
                }
                if (buffer.Length % typeSize != 0)
                {
                    throw new ArgumentException("Buffer size not an integer number of elements");
                }
                var elements = buffer.Length / typeSize;

                ulong[] block = new ulong[1];
                block[0] = (ulong)elements;
                using (var hyperslab = H5HyperslabID.AppendElements(dataset, block))
                {
                    H5DWriteInternal(dataset, hyperslab.SpaceId, buffer);
                }
            }
        }

        /// <summary>
        /// Packs one compound element. Each value's type must equal its field's type exactly, and
        /// the bytes are placed one field after another from offset 0. The output array has the
        /// datatype's full size, so any bytes that are not filled stay zero.
        /// </summary>
        private static byte[] ByteifyObjects(object[] objs, H5DataTypeID datatype)
        {
            var dt = datatype.GetCompoundDataType();
            if (objs.Length != dt.Fields.Count)
            {
                throw new ArgumentException("Incorrect compound type definition");
            }
            var encoding = new ASCIIEncoding();
            byte[] ret = new byte[datatype.GetSize()];
            byte[] bytes = null;
            int idx = 0;
            for (int i = 0; i < objs.Length; i++)
            {
                var cfd = dt.Fields[i];
                var val = objs[i];
                // A null string field becomes an empty string and is stored as all zero bytes. A
                // null in any other field fails at the GetType call.
                if (val == null && cfd.Type == typeof(string))
                {
                    val = string.Empty;
                }
                var type = val.GetType();
                if (type != cfd.Type)
                {
                    throw new ArgumentException("Incorrect compound type definition");
                }
                if (type == typeof(byte))
                {
                    // A byte is widened to Int16 before conversion, so it takes two bytes in the
                    // packed element.
                    bytes = BitConverter.GetBytes((Int16)(byte)val);
                }
                else if (type == typeof(bool))
                {
                    bytes = BitConverter.GetBytes((bool)val);
                }
                else if (type == typeof(Int16))
                {
                    bytes = BitConverter.GetBytes((Int16)val);
                }
                else if (type == typeof(int))
                {
                    bytes = BitConverter.GetBytes((int)val);
                }
                else if (type == typeof(long))
                {
                    bytes = BitConverter.GetBytes((long)val);
                }
                else if (type == typeof(float))
                {
                    bytes = BitConverter.GetBytes((float)val);
                }
                else if (type == typeof(double))
                {
                    bytes = BitConverter.GetBytes((double)val);
                }
                else if (type == typeof(string))
                {
                    // String fields are written as exactly the field's size in bytes: longer
                    // values are cut and shorter ones leave trailing zeros. For a field of 8
                    // bytes, abc gives a, b, c and five zero bytes.
                    int sz = cfd.Size;
                    var outstr = (string)val;
                    bytes = new byte[sz];
                    if (outstr.Length > sz)
                    {
                        encoding.GetBytes(outstr.Substring(0, sz))
                            .CopyTo(bytes, 0);
                    }
                    else
                    {
                        encoding.GetBytes(outstr)
                            .CopyTo(bytes, 0);
                    }
                }
                // idx advances by the number of bytes just written, so fields are packed with no
                // padding between them. An int followed by a double puts the double at offset 4.
                Buffer.BlockCopy(bytes, 0, ret, idx, bytes.Length);
                idx += bytes.Length;
            }
            return ret;
        }

        /// <summary>
        /// Add one or more elements to an existing dataset. The dataset's predefined chunk size determines how many elements can be added at one time.
        /// </summary>
        public void AddElements<T>(string datasetName, T[] values, int elementsToWrite = int.MinValue)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddElements");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                ulong[] block = new ulong[1];
                // int.MinValue means the count was not given, so the whole array is appended. A
                // smaller explicit count writes just the first elementsToWrite values.
                if (elementsToWrite == int.MinValue)
                {
                    block[0] = (ulong)(values.Length);
                }
                else
                {
                    block[0] = (ulong)elementsToWrite;
                }
                using (var hyperslab = H5HyperslabID.AppendElements(dataset, block))
                {
                    H5DWriteInternal(dataset, hyperslab.SpaceId, values);
                }
            }
        }

        /// <summary>
        /// This method translates the chunkId into the start index required by the InsertValues subroutine.  It is safe to keep and re-write
        /// to the same chunkId as the previous call as it will just over-write the original data.  
        /// </summary>
        public void InsertChunk<T>(string datasetName, T[] values, int chunkIdx)
        {
            ThrowIfNull(values, datasetName);

            InsertDatasetPreCheck(datasetName, "InsertChunk");

            // The start index is the chunk length times chunkIdx. With a chunk length of 1000,
            // chunkIdx 3 writes from element 3000. The long result is cast back to int for
            // InsertValues.
            long startIdx = GetChunkSize(datasetName)[0] * chunkIdx;
            InsertValues(datasetName, values, (int)startIdx);
        }

        /// <summary>
        /// This method translates the chunkId into the row and col indices required by the InsertValues subroutine.  It is safe to keep and re-write
        /// to the same chunkId as the previous call as it will just over-write the original data.  
        /// </summary>
        public void InsertChunk<T>(string datasetName, T[,] values, int chunkRowIdx, int chunkColIdx)
        {
            ThrowIfNull(values, datasetName);

            InsertDatasetPreCheck(datasetName, "InsertChunk");

            // Row and column offsets scale separately. With 256-by-100 chunks, chunk (2, 1) starts
            // at row 512, column 100.
            long[] chunkSize = GetChunkSize(datasetName);
            long rowStartIdx = chunkSize[0] * chunkRowIdx;
            long colStartIdx = chunkSize[1] * chunkColIdx;

            InsertValues(datasetName, values, (int)rowStartIdx, (int)colStartIdx);
        }


        /// <summary>
        /// Inserts values at a specified 1d array index in the array.  You must call InitializeDataset on this arrayname give it's size and if use it, it's chunk size.
        /// </summary>
        public void InsertValues<T>(string datasetName, T[] values, int startIdx)
        {
            ThrowIfNull(values, datasetName);

            InsertDatasetPreCheck(datasetName, "InsertValues");

            if (typeof(T) == typeof(string))
            {
                throw new NotImplementedException();
            }
            else
            {
                // Opens the dataset for writing and writes values.Length elements through a
                // hyperslab that starts at startIdx.
                using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
                {
                    ulong[] dims = new ulong[1];
                    dims[0] = (ulong)values.Length;
                    using (var hyperslab = H5HyperslabID.Insert1D(dataset, dims, startIdx))
                    {
                        H5DWriteInternal(dataset, hyperslab.SpaceId, values);
                    }
                }
            }
        }

        /// <summary>
        /// Inserts values at a specified row and column in the 2d array.  You must call InitializeDataset on this arrayname give it's size and if use it, it's chunk size.
        /// </summary>
        public void InsertValues<T>(string datasetName, T[,] values, int startRow, int startCol)
        {
            ThrowIfNull(values, datasetName);

            InsertDatasetPreCheck(datasetName, "InsertValues");

            if (typeof(T) == typeof(string))
            {
                throw new NotImplementedException();
            }
            else
            {
                using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
                {
                    ulong[] dims = new ulong[2];
                    dims[0] = (ulong)values.GetLength(0);
                    dims[1] = (ulong)values.GetLength(1);
                    // The written block has the array's own shape, with its corner at (startRow,
                    // startCol).
                    using (var hyperslab = H5HyperslabID.Insert2D(dataset, dims, startRow, startCol))
                    {
                        H5DWriteInternal(dataset, hyperslab.SpaceId, values);
                    }
                }
            }
        }

        /// <summary>
        /// Appends columns to the end of a 2D dataset.
        /// </summary>
        public void AddColumns<T>(string datasetName, T[,] values)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddColumns");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                // Delegates to the handle overload, which callers that already hold an open
                // dataset can use directly to skip the lookup.
                AddColumns(dataset, values);
            }
        }

        /// <summary>
        /// Appends columns to the end of a dataset - assumes that the dataset was retrieved using the GetDataset/CreateDataset functions
        /// </summary>
        public void AddColumns<T>(H5DatasetID dataset, T[,] values)
        {
            // The appended block has the array's row and column counts.
            ulong[] dims = new ulong[2];
            dims[0] = (ulong)values.GetLength(0);
            dims[1] = (ulong)values.GetLength(1);

            using (var hyperslab = H5HyperslabID.AppendColumns(dataset, dims))
            {
                H5DWriteInternal(dataset, hyperslab.SpaceId, values);
            }
        }

        public void AddColumn<T>(string datasetName, T[] values)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddColumn");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                AddColumn(dataset, values);
            }
        }


        public void AddColumn<T>(H5DatasetID dataset, T[] values)
        {
            // A 1D array becomes an N-by-1 block, so it is added as one column of values.Length
            // rows.
            ulong[] dims = new ulong[2];
            dims[0] = (ulong)values.Length;
            dims[1] = 1;

            using (var hyperslab = H5HyperslabID.AppendColumns(dataset, dims))
            {
                H5DWriteInternal(dataset, hyperslab.SpaceId, values);
            }
        }

        /// <summary>
        /// Appends a 1D array to the end a 2d array.
        /// </summary>
        public void AddRow<T>(string datasetName, T[] values)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddRow");

            // Opens the dataset through the base class's OpenDataset, unlike the neighbouring
            // overloads that call H5DatasetID.Open directly.
            using (var dataset = OpenDataset(datasetName, 0))
            {
                AddRow(dataset, values);
            }
        }

        /// <summary>
        /// Appends a 1D array to the end a 2d array.  Faster than the overload because no lookup and no file-open required.
        /// </summary>
        public void AddRow<T>(H5DatasetID dataset, T[] values)
        {
            ThrowIfNull(values, dataset.DatasetName);

            // A 1D array is treated as a 1-by-N block and appended as one row of values.Length
            // columns.
            ulong[] dims = new ulong[2];
            dims[0] = 1;
            dims[1] = (ulong)values.Length;

            using (var hyperslab = H5HyperslabID.AppendRows(dataset, dims))
            {
                H5DWriteInternal(dataset, hyperslab.SpaceId, values);
            }
        }

        /// <summary>
        /// Handy for the case where you want to write a 2D tile region of data.  Can also be used for inserting single rows.
        /// </summary>
        public void AddRows<T>(string datasetName, T[,] values, int rowsToWrite = int.MinValue)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddRows");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                ulong[] dims = new ulong[2];
                // The same int.MinValue marker as in AddElements: when the count is omitted, all
                // rows of values are written.
                if (rowsToWrite == int.MinValue)
                {
                    dims[0] = (ulong)values.GetLength(0);
                }
                else
                {
                    dims[0] = (ulong)rowsToWrite;
                }
                dims[1] = (ulong)values.GetLength(1);

                using (var hyperslab = H5HyperslabID.AppendRows(dataset, dims))
                {
                    H5DWriteInternal(dataset, hyperslab.SpaceId, values);
                }
            }
        }

        /// <summary>
        /// Same as the overload above, but the block is written at dstStartRow through InsertRows
        /// rather than after the last row.
        /// </summary>
        public void AddRows<T>(string datasetName, T[,] values, int rowsToWrite, int dstStartRow)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddRows");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                ulong[] dims = new ulong[2];
                if (rowsToWrite == int.MinValue)
                {
                    dims[0] = (ulong)values.GetLength(0);
                }
                else
                {
                    dims[0] = (ulong)rowsToWrite;
                }
                dims[1] = (ulong)values.GetLength(1);

                using (var hyperslab = H5HyperslabID.InsertRows(dataset, dims, dstStartRow))
                {
                    H5DWriteInternal(dataset, hyperslab.SpaceId, values);
                }
            }
        }

        /// <summary>
        /// Writes one row at rowIndex through InsertRows, so a row can be placed or rewritten at
        /// any position.
        /// </summary>
        public void AddRow<T>(string datasetName, T[] values, int rowIndex)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddRow");

            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                ulong[] dims = new ulong[2];
                dims[0] = 1;
                dims[1] = (ulong)values.Length;

                using (var hyperslab = H5HyperslabID.InsertRows(dataset, dims, rowIndex))
                {
                    H5DWriteInternal(dataset, hyperslab.SpaceId, values);
                }
            }
        }

        /// <summary>
        /// Creates a temporary copy of the dataset with a given row-chunk size, deletes the original dataset, and renames the other chunk to its name.
        /// </summary>
        public void Rechunk2D<T>(string datasetName, int newChunkRowCount)
        {
            // The copy is built under datasetName with a suffix added. A leftover dataset with
            // that name is deleted first, so CreateExtendible starts from nothing.
            string tempDataset = datasetName + "__TEMP__";
            if (ExistsAsDataset(tempDataset))
            {
                Delete(tempDataset);
            }
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                // Only the space identifier is needed; it gives the current row and column counts.
                dataset.GetNativeIDs(out _, out _, out long spaceId);
                
                var dims = GetDimensions(spaceId);
                int rowCount = (int)dims[0];
                int colCount = (int)dims[1];

                ulong[] chunkDims = new ulong[2];
                // Each new chunk spans every column and newChunkRowCount rows.
                chunkDims[0] = (ulong)(newChunkRowCount);
                chunkDims[1] = (ulong)colCount;
                using (var dataset2 = H5DatasetID.CreateExtendible(FileId, tempDataset, typeof(T), chunkDims, 0))
                {
                    // Rows are copied one chunk-sized band at a time. For 1000 rows with 300 per
                    // chunk there are 4 bands starting at rows 0, 300, 600 and 900, and the last
                    // one holds 100 rows.
                    int chunkCount = (int)Math.Ceiling((double)dims[0] / (double)newChunkRowCount);
                    
                    T[,] values = null;
                    for(int chunkIdx = 0; chunkIdx < chunkCount; chunkIdx++)
                    {
                        int rowIdx = chunkIdx * newChunkRowCount;
                        int chunkRowCount = Math.Min(newChunkRowCount, rowCount - rowIdx);

                        // values is passed by ref, so whatever array ReadRows fills for one band
                        // is handed back in for the next.
                        ReadRows<T>(dataset, rowIdx, chunkRowCount, ref values);
                        AddRows(dataset2, values);
                    }
                }
            }
            // The original is deleted, the temporary dataset is copied to its name through the
            // reader's CopyTo, and then the temporary is removed.
            Delete(datasetName);
            CopyTo(this, tempDataset, datasetName);
            Delete(tempDataset);
        }

        /// <summary>
        /// Same as above - just without the overhead of looking up the info about dset-name.  Call this one if you are going to be writing
        /// data many times.  It's much faster.
        /// </summary>
        public void AddRows<T>(H5DatasetID dataset, T[,] values, int rowsToWrite, int dstStartRow)
        {
            ThrowIfNull(values, dataset.DatasetName);
            ulong[] dims = new ulong[2];
            if (rowsToWrite == int.MinValue)
            {
                dims[0] = (ulong)values.GetLength(0);
            }
            else
            {
                dims[0] = (ulong)rowsToWrite;
            }

            dims[1] = (ulong)values.GetLength(1);

            // Written at dstStartRow rather than appended. Callers that write many blocks can keep
            // one dataset handle open and avoid reopening it for each block.
            using (var hyperslab = H5HyperslabID.InsertRows(dataset, dims, dstStartRow))
            {
                H5DWriteInternal(dataset, hyperslab.SpaceId, values);
            }
        }

        /// <summary>
        /// Same as above - just without the overhead of looking up the info about dset-name.  Call this one if you are going to be writing
        /// data many times.  It's much faster.
        /// </summary>
        public void AddRows<T>(H5DatasetID dataset, T[,] values, int rowsToWrite = int.MinValue)
        {
            ThrowIfNull(values, dataset.DatasetName);
            ulong[] dims = new ulong[2];
            if (rowsToWrite == int.MinValue)
            {
                dims[0] = (ulong)values.GetLength(0);
            }
            else
            {
                dims[0] = (ulong)rowsToWrite;
            }

            dims[1] = (ulong)values.GetLength(1);

            // AppendRows receives the block shape, and the first dims[0] rows of values are
            // written after the dataset's current rows.
            using (var hyperslab = H5HyperslabID.AppendRows(dataset, dims))
            {
                H5DWriteInternal(dataset, hyperslab.SpaceId, values);
            }
        }

        /// <summary>
        /// Writes a tile/chunk directly to an HDF file, doesn't deal with memory copy or built-in-layers.
        /// </summary>
        public unsafe void TestDirectChunkWriting(string dsetName, float[] values)
        {
            // The dataset gets a single chunk as long as the whole array, so the compressed buffer
            // covers the chunk at offset 0 in full.
            var dims = new ulong[] { (ulong)values.Length };
            var chunks = new ulong[] { (ulong)values.Length };
            var dset = H5DatasetID.CreateBasic(FileId, dsetName, typeof(float), dims, chunks, 0);
            // Four bytes per float; Buffer.BlockCopy copies the raw bit patterns.
            var bytes = new byte[values.Length * 4];
            Buffer.BlockCopy(values, 0, bytes, 0, bytes.Length);
            using (var compressInput = new MemoryStream(bytes))
            {
                using (var mem = new MemoryStream())
                {
                    // leaveOpen is true, so closing the DeflateStream flushes the compressed tail
                    // into mem without closing mem, whose length and buffer are read next.
                    using (var compressor = new DeflateStream(mem, CompressionLevel.Fastest, true))
                    {
                        compressInput.CopyTo(compressor);
                        compressor.Close();
                        var len = (int)mem.Length;
                        // GetBuffer returns the stream's internal array, which can be longer than
                        // the data, so len limits what HDF5 reads.
                        var buf = mem.GetBuffer();
                        var boffset = new ulong[1];
                        fixed (byte* ptr = &buf[0])
                        {
                            // A filter mask of 0 tells HDF5 that every filter in the pipeline was
                            // applied to this chunk.
                            H5DO.write_chunk(dset.DatasetId, H5P.DEFAULT, 0, ref boffset[0], (IntPtr)len, (IntPtr)ptr);
                        }
                    }
                }
            }
            dset.Dispose();
            float[] read = null;
            // The dataset is closed and then read straight back through ReadDataset.
            ReadDataset(dsetName, ref read);
        }

        public void AddStringRows(string datasetName, string[,] values, int rowsToWrite = int.MinValue)
        {
            ThrowIfNull(values, datasetName);

            AppendDatasetPreCheck(datasetName, "AddStringRows");
            using (var dataset = H5DatasetID.Open(FileId, datasetName, read: true, write: true))
            {
                // The block spans every column of values and has rowsToWrite rows, or all rows by
                // default.
                ulong[] block = new ulong[2];
                if (rowsToWrite == int.MinValue)
                {
                    block[0] = (ulong)values.GetLength(0);
                }
                else
                {
                    block[0] = (ulong)rowsToWrite;
                }

                block[1] = (ulong)values.GetLength(1);
                using (var hyperslab = H5HyperslabID.AppendRows(dataset, block))
                {
                    // Each cell is padded or cut to the dataset's string width before writing, so
                    // each row of the byte matrix holds columns times width bytes.
                    int maxStringSize = dataset.DataType.GetSize();
                    byte[,] bytes = GetBytes(values, maxStringSize);
                    H5DWriteInternal(dataset, hyperslab.SpaceId, bytes);
                }
            }
        }

        /// <summary>
        /// Stores a jagged collection as two datasets. infoDataset gets one row per element holding
        /// its starting point index and point count, and valueDataset gets one row per point with
        /// valsPerPoint values. For elements with 3, 0 and 2 points, the info rows are (0, 3), (3,
        /// 0) and (3, 2), and the value dataset ends with 5 rows.
        /// </summary>
        public void WriteJagged<T, K>(string infoDataset, string valueDataset, IList<T> elements, int valsPerPoint, Func<T, int> getPointCount, Action<T, int, K[]> getPointData)
            where K: unmanaged
        {
            // The old datasets are deleted first, so an empty input, or one with no points, leaves
            // neither dataset in the file.
            if (ExistsAsDataset(infoDataset))
            {
                Delete(infoDataset);
            }
            if (ExistsAsDataset(valueDataset))
            {
                Delete(valueDataset);
            }
            if (elements.Count == 0)
            {
                return;
            }
            // A null element counts as zero points, both here and in the loop below.
            int pointCount = elements.Sum(pl => pl == null ? 0 : getPointCount(pl));
            if (pointCount == 0)
            {
                return;
            }
            int bytes = Marshal.SizeOf<K>();

            // Info chunks hold at most 256 rows. The value chunk height comes from RowChunkSize,
            // which is given the point count, the values per point and the byte size of K.
            Create2dExtendibleDataset<int>(infoDataset, Math.Min(elements.Count, 256), 2);
            int rows = RowChunkSize(pointCount, valsPerPoint, 18, bytes);
            Create2dExtendibleDataset<K>(valueDataset, rows, valsPerPoint);
            using (var iwrit = OpenDataset(infoDataset, 0)) // faster to repeatedly write into a given dataset if already opened.
            using (var vwrit = OpenDataset(valueDataset, 0))
            {
                int currIdx = 0;
                var values = new int[2];
                // points is reused for every getPointData call, which fills its valsPerPoint slots
                // for point q.
                var points = new K[valsPerPoint];

                for (int i = 0; i < elements.Count; i++)
                {
                    T el = elements[i];
                    int thesePoints = el == null ? 0 : getPointCount(el);
                    values[0] = currIdx;
                    values[1] = thesePoints;
                    // An info row is written even for a null or empty element, so info rows stay
                    // one-to-one with elements.
                    this.AddRow(iwrit, values);
                    currIdx += thesePoints;
                    if (thesePoints > 0)
                    {
                        // Each element's points go into a new block of thesePoints by
                        // valsPerPoint, appended with a single AddRows call.
                        K[,] vals = new K[thesePoints, valsPerPoint];
                        for (int q = 0; q < thesePoints; q++)
                        {
                            getPointData(el, q, points);
                            for (int ii = 0; ii < valsPerPoint; ii++)
                            {
                                vals[q, ii] = points[ii];
                            }
                        }
                        this.AddRows(vwrit, vals);
                    }
                }
            }
        }

        #endregion
        
        #region Copy and Rename Methods

        /// <summary>
        /// An existing destination, dataset or group, is deleted first because H5O.copy fails when
        /// the destination name is already taken. The copy stays within this file.
        /// </summary>
        public void CopyTo(string sourceObject, string destinationObject)
        {
            if (ExistsAsGroup(destinationObject) || ExistsAsDataset(destinationObject))
            {
                Delete(destinationObject);
            }

            H5O.copy(this.FileId, sourceObject, this.FileId, destinationObject, H5P.DEFAULT, H5P.DEFAULT);            
        }

        /// <summary>
        /// Done as a full copy followed by deletion of the source, unlike RenameGroup, which only
        /// moves the link.
        /// </summary>
        public void Rename(string sourceObject, string destinationObject)
        {            
            CopyTo(sourceObject, destinationObject);
            Delete(sourceObject);
        }

        public void CopyAttributesTo(string sourceObject, string destinationObject)
        {
            // Each attribute's type selects the Transfer instantiation. Arrays pass their rank and
            // element type; scalars pass rank 0.
            var allAttrKeys = GetAttributeNamesAndTypes(sourceObject);

            foreach (var k in allAttrKeys)
            {
                var aname = k.Key;

                // Attributes whose type comes back as null are skipped rather than causing a
                // failure.
                if (k.Value == null)
                {
                    continue;
                }
                var atype = k.Value;

                int rank = 0;
                if (atype.IsArray)
                {
                    rank = atype.GetArrayRank();
                    atype = atype.GetElementType();
                }

                // Only string, int, long, float, double and bool element types are handled. Any
                // other type throws NotImplementedException, and the attributes handled before it
                // stay copied.
                if (atype == typeof(string))
                    Transfer<string>(this, this, sourceObject, destinationObject, aname, rank);
                else if (atype == typeof(int))
                    Transfer<int>(this, this, sourceObject, destinationObject, aname, rank);
                else if (atype == typeof(long))
                    Transfer<long>(this, this, sourceObject, destinationObject, aname, rank);
                else if (atype == typeof(float))
                    Transfer<float>(this, this, sourceObject, destinationObject, aname, rank);
                else if (atype == typeof(double))
                    Transfer<double>(this, this, sourceObject, destinationObject, aname, rank);
                else if (atype == typeof(bool))
                    Transfer<bool>(this, this, sourceObject, destinationObject, aname, rank);
                else throw new NotImplementedException();
            }
        }
        #endregion

        public void AddComment(H5DatasetID dataset, string comment)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Pins the float array and passes its bytes, four per value, to the shared direct-chunk
        /// routine. chunkIndex counts chunks, not elements.
        /// </summary>
        public unsafe void WriteChunkDirect(H5DatasetID dataset, int[] chunkIndex, float[] values)
        {
            fixed (float* ptrOfValues = values)
            {
                byte* bytePointer = (byte*)(IntPtr)(void*)ptrOfValues;
                WriteChunkDirect_Internal(dataset, chunkIndex, bytePointer, values.Length * 4);
            }
        }

        /// <summary>
        /// Compresses the raw tile, grows the dataset when the chunk lies beyond its current
        /// extent, and writes the compressed bytes as one chunk with Advanced.write_chunk, which
        /// bypasses HDF5's own filter pipeline.
        /// </summary>
        private unsafe void WriteChunkDirect_Internal(H5DatasetID dataset, int[] chunkIndex, byte* buffer, int bufLen)
        {
            // A filter mask of 0 declares every filter already applied, so HDF5 stores the bytes
            // as given.
            var filter_mask = 0U;
            var chunkSize = GetChunkSize(dataset);

            // Needs to be in elements, not dimension indices
            ulong[] elementIndex = new ulong[chunkIndex.Length];
            // Chunk (2, 0) with 256-by-100 chunks gives the element offset (512, 0).
            for (int i = 0; i < chunkIndex.Length; i++)
            {
                elementIndex[i] = (ulong)chunkIndex[i] * (ulong)chunkSize[i];
            }

            byte[] outputBuffer = null;
            int validLen = 0;
            using (var mem = new UnmanagedMemoryStream(buffer, bufLen))
            {
                // The returned buffer leaves two free bytes at the front and four free bytes at
                // the end, and validLen counts both gaps.
                CompressTile_Reuse_ZlibHeaderAdlerSpace(mem, out outputBuffer, out validLen);
            }
            // calculate the Adler32:
            outputBuffer[0] = 0x58;
            outputBuffer[1] = 0x85;
            // The two leading bytes fill the header slot reserved at the front. The checksum is
            // computed over the uncompressed input and written into the four trailing bytes that
            // the compressor left free.
            var adler = Advanced.Adler32.ComputeAdler32(buffer, 0, bufLen);
            outputBuffer[validLen - 4] = adler[0];
            outputBuffer[validLen - 3] = adler[1];
            outputBuffer[validLen - 2] = adler[2];
            outputBuffer[validLen - 1] = adler[3];

            // If the caller failed to call SetExtent ahead of time, resize the dataset as a convenience to the caller.
            long[] datasetExtents = GetDatasetDimensions(dataset);
            // Each dimension is grown to at least (chunk index + 1) times the chunk size. Writing
            // chunk 2 of 256 rows into a 600-row dataset raises the row extent to 768, while
            // dimensions that are already large enough keep their size.
            ulong[] newExtent = new ulong[datasetExtents.Length];
            bool needToSetExtent = false;
            for (int i = 0; i < datasetExtents.Length; i++)
            {
                var currSize = datasetExtents[i];
                var minSize = (chunkIndex[i] + 1) * chunkSize[i];
                if (currSize < minSize)
                {
                    newExtent[i] = (ulong)minSize;
                    needToSetExtent = true;
                }
                else
                {
                    newExtent[i] = (ulong)currSize;
                }
            }

            if (needToSetExtent)
            {
                // SetExtent also refreshes the dataset's cached space identifier.
                SetExtent(dataset, newExtent);
            }

            // write the data:
            PinPointer(outputBuffer, (ptr) =>
            {
                // PinPointer keeps outputBuffer fixed while HDF5 reads validLen bytes from it.
                Advanced.write_chunk(dataset.DatasetId, H5P.DEFAULT, filter_mask, elementIndex, (IntPtr)validLen, ptr);
            });
        }

        /// <summary>
        /// Variant for any struct element type. The byte length is the element count times
        /// Marshal.SizeOf&lt;T&gt;; for example, 256 doubles give 2048 bytes.
        /// </summary>
        unsafe public void WriteChunkDirect_Threadsafe<T>(H5DatasetID dataset, int[] chunkIndex, T[] values) where T: struct
        {
            PinPointer(values, (IntPtr iptr) =>
            {
                WriteChunkDirect_Internal_Threadsafe(dataset, chunkIndex, (byte*)iptr, values.Length * Marshal.SizeOf<T>());
            });
        }

        /// <summary>
        /// For a 2D array, Length counts all elements, so a 256-by-100 float tile gives 102400
        /// bytes.
        /// </summary>
        unsafe public void WriteChunkDirect_Threadsafe<T>(H5DatasetID dataset, int[] chunkIndex, T[,] values) where T: struct
        {
            PinPointer(values, (IntPtr iptr) =>
            {
                WriteChunkDirect_Internal_Threadsafe(dataset, chunkIndex, (byte*)iptr, values.Length * Marshal.SizeOf<T>());
            });            
        }

        /// <summary>
        /// Same as WriteChunkDirect_Internal, except that the chunk size comes from
        /// GetCachedChunkSize and the dataset is never resized here. Parallel callers have to set
        /// the extent beforehand.
        /// </summary>
        private unsafe void WriteChunkDirect_Internal_Threadsafe(H5DatasetID dataset, int[] chunkIndex, byte* buffer, int bufLen)
        {
            var filter_mask = 0U;
            var chunkSize = GetCachedChunkSize(dataset);

            // Needs to be in elements, not dimension indices
            ulong[] elementIndex = new ulong[chunkIndex.Length];
            for (int i = 0; i < chunkIndex.Length; i++)
            {
                elementIndex[i] = (ulong)chunkIndex[i] * (ulong)chunkSize[i];
            }

            byte[] outputBuffer = null;
            int validLen = 0;
            using (var mem = new UnmanagedMemoryStream(buffer, bufLen))
            {
                CompressTile_Reuse_ZlibHeaderAdlerSpace(mem, out outputBuffer, out validLen);
            }
            // calculate the Adler32:
            outputBuffer[0] = 0x58;
            outputBuffer[1] = 0x85;
            var adler = Advanced.Adler32.ComputeAdler32(buffer, 0, bufLen);
            outputBuffer[validLen - 4] = adler[0];
            outputBuffer[validLen - 3] = adler[1];
            outputBuffer[validLen - 2] = adler[2];
            outputBuffer[validLen - 1] = adler[3];

            // With safety checks on, the method throws if the dataset is smaller, in any
            // dimension, than the chunk's starting element offset.
            if (IsSafetyChecksOn)
            {
                // Check the size
                long[] datasetExtents = GetDatasetDimensions(dataset);
                for (int i = 0; i < datasetExtents.Length; i++)
                {
                    var currSize = datasetExtents[i];
                    var minSize = chunkIndex[i] * chunkSize[i];
                    if (currSize < minSize)
                    {
                        throw new Exception("You need to call SetExtent first to pre-size the dataset to the correct dimensions.");
                    }
                }
            }

            // write the data:
            PinPointer(outputBuffer, (ptr) =>
            {
                Advanced.write_chunk(dataset.DatasetId, H5P.DEFAULT, filter_mask, elementIndex, (IntPtr)validLen, ptr);
            });
        }

        /// <summary>
        /// Opens the dataset by name and writes all its rows without progress reporting.
        /// </summary>
        public void WriteParallelByRow<T>(string dataset, Func<int, T[]> getRow) where T: struct
        {
            using (var ds = OpenDataset(dataset, 0))
            {
                WriteParallelByRow(ds, getRow, null);
            }
        }

        // assume chunkdims[1] == dsdims[1]
        unsafe public void WriteParallelByRow<T>(H5DatasetID dataset, Func<int, T[]> getRow, ProgressReporter prog = null) where T : struct
        {
            // When no reporter is given, ProgressReporter.None() is used, so the loop can report
            // unconditionally.
            if (prog == null)
            {
                prog = ProgressReporter.None();
            }
            long[] chunkSize = GetChunkSize(dataset);
            long[] dsetDims = GetDatasetDimensions(dataset);
            int nRows = (int)dsetDims[0];
            int cols = (int)dsetDims[1];
            // A zero extent in either dimension throws, because rows are requested by index up to
            // the current extent.
            if (nRows == 0 || cols == 0)
            {
                throw new Exception("You need to call SetExtent first to pre-size the dataset to the correct dimensions.");
            }
            int nRowsPerChunk = (int)chunkSize[0];
            int nColsPerChunk = (int)chunkSize[1];

            if (dsetDims.Length != 2)
            {
                throw new NotSupportedException("Dataset must have 2 dimensions.");
            }

            // Chunks are whole bands of rows. 1000 rows with 256 rows per chunk gives 4 bands, and
            // the last band holds 232 rows.
            int chunksTall = (int)Math.Ceiling((float)nRows / (float)nRowsPerChunk);

            // Just allocate a buffer exactly the size of each chunk and re-use it for each row of the output.  Faster than dynamically allocating for the whole thing.
            ThreadLocal<T[]> tlChunkBuffer = new ThreadLocal<T[]>(() => new T[nRowsPerChunk * nColsPerChunk]);
            // Row and chunk byte sizes use the chunk's column count, so each row returned by
            // getRow needs at least nColsPerChunk elements. Buffer.BlockCopy accepts only arrays
            // of primitive types, which restricts T further.
            int rowSizeBytes = Marshal.SizeOf<T>() * nColsPerChunk;
            int chunkSizeBytes = Marshal.SizeOf<T>()* nRowsPerChunk* nColsPerChunk;

            int chunksComplete = 0;
            object progLock = new object();
            // Each band is filled and written on its own, so getRow can be called from several
            // threads at once and in any row order.
            Parallel.For(0, chunksTall, chunkIdx =>
            {
                int y0 = chunkIdx * nRowsPerChunk;
                int yNext = y0 + nRowsPerChunk;
                int yEnd = Math.Min(yNext, nRows);
                // Each thread reuses its own chunk buffer across bands, so bands on different
                // threads never share memory.
                var chunkBuf = tlChunkBuffer.Value;
                for (int y = y0; y < yEnd; y++)
                {
                    var row = getRow(y);
                    Buffer.BlockCopy(row, 0, chunkBuf, (y - y0) * rowSizeBytes, rowSizeBytes);
                }
                // In a short final band the unfilled tail is reset to default, because the reused
                // buffer can still hold rows from an earlier band. With 232 rows filled, every
                // element from 232 times the column count onward is cleared.
                if (yNext != yEnd)
                {
                    // not an even multiple of chunksize so the rest will be partially filled.
                    for (int i = (yEnd - y0) * nColsPerChunk; i < chunkBuf.Length; i++)
                    {
                        chunkBuf[i] = default(T);
                    }
                }
                // The column chunk index is always 0, since one chunk covers every column.
                var chunkArr = new int[] { chunkIdx, 0 };
                PinPointer(chunkBuf, iptr =>
                {
                    WriteChunkDirect_Internal_Threadsafe(dataset, chunkArr, (byte*)iptr, chunkSizeBytes);
                });
                // The counter is shared across threads and guarded by the lock. The percentage is
                // truncated, so 3 of 4 bands reports 75.
                lock (progLock)
                {
                    chunksComplete++;
                    prog.ReportProgress((int)(100f * chunksComplete / chunksTall));
                }
            });
        }

        /// <summary>
        /// Prepares a pre-sized dataset for direct-chunk access via the "WriteChunk" variant that operates on pre-compressed data.  Required before calling WriteChunkDirect variants
        /// </summary>
        public void SetExtent(H5DatasetID dataset, long[] newDims)
        {
            // Converts the dimensions to unsigned values and forwards them.
            SetExtent(dataset, LongToULong(newDims));
        }

        /// <summary>
        /// Prepares a pre-sized dataset for direct-chunk access via the "WriteChunk" variant that operates on pre-compressed data.  Required before calling WriteChunkDirect variants
        /// </summary>
        public void SetExtent(H5DatasetID dataset, ulong[] newDims)
        {
            // After H5D.set_extent resizes the dataset, the old dataspace no longer matches it.
            // The cached SpaceId is therefore closed and fetched again for later hyperslab and
            // size queries.
            H5D.set_extent(dataset.DatasetId, newDims);
            H5S.close(dataset.SpaceId);
            dataset.SpaceId = H5D.get_space(dataset.DatasetId);
        }

        /// <summary>
        /// Deflates the whole stream at the fastest level into a growable memory stream. The
        /// returned buffer is the stream's internal array and can be longer than the data; bufLen
        /// is the valid length.
        /// </summary>
        private static void CompressTile(Stream dataStream, out byte[] buf, out int bufLen)
        {
            using (var mem = new MemoryStream())
            {
                using (var compressor = new DeflateStream(mem, CompressionLevel.Fastest, true))
                {
                    dataStream.CopyTo(compressor);
                    compressor.Close();
                    bufLen = (int)mem.Length;
                    buf = mem.GetBuffer();
                }
            }
        }

        /// <summary>
        /// Deflates the tile into a reused buffer, leaving two free bytes in front of the
        /// compressed data and four after it. For 1000 compressed bytes, bufLen is 1006 and the
        /// trailing four bytes sit at indices 1002 to 1005.
        /// </summary>
        private static void CompressTile_Reuse_ZlibHeaderAdlerSpace(Stream dataStream, out byte[] buf, out int bufLen)
        {
            var buff = _compressionBuffers.Value;

            int offset = sizeof(ushort); // leave room for zlib header at the beginning (computed later by HDF prior to writing)
            using (var mem = new CustomMemoryStream(buff, offset))
            {
                using (var compressor = new DeflateStream(mem, CompressionLevel.Fastest, true))
                {
                    dataStream.CopyTo(compressor);
                    compressor.Close();
                    mem.AddLength(sizeof(int));     // leave room for adler32 at the end (computed later by HDF prior to writing)
                    bufLen = (int)mem.Length;
                    buf = mem.Buffer;
                    // The buffer in use is stored back into _compressionBuffers.Value, so the next
                    // call starts from it.
                    _compressionBuffers.Value = buf;
                }
            }
        }

        #region Private methods

        /// <summary>
        /// Forces a flush of all open data. Only needed if you wish to open the file in read-only mode in another process and read data as this file is being written asynchronously.
        /// </summary>
        public void Flush()
        {
            // GLOBAL scope flushes this file together with any files mounted on it.
            H5F.flush(FileId, H5F.scope_t.GLOBAL);
        }

        /// <summary>
        /// Whole-dataset writes. H5S.ALL for both the memory and file space means the buffer has to
        /// hold exactly as many elements as the dataset, in row-major order.
        /// </summary>
        private void H5DWriteInternal<T>(long datasetId, long typeId, T[] buffer)
        {
            PinPointer(buffer, (ptr) =>
            {
                int status = H5D.write(datasetId, typeId, H5S.ALL, H5S.ALL, H5P.DEFAULT, ptr);
            });
        }

        private void H5DWriteInternal<T>(long datasetId, long typeId, T[,] buffer)
        {
            PinPointer(buffer, (ptr) =>
            {
                int status = H5D.write(datasetId, typeId, H5S.ALL, H5S.ALL, H5P.DEFAULT, ptr);
            });
        }

        private void H5DWriteInternal<T>(long datasetId, long typeId, T[,,] buffer)
        {
            PinPointer(buffer, (ptr) =>
            {
                int status = H5D.write(datasetId, typeId, H5S.ALL, H5S.ALL, H5P.DEFAULT, ptr);
            });
        }

        private void H5DWriteInternal<T>(H5DatasetID dataset, T[] buffer)
        {
            H5DWriteInternal(dataset.DatasetId, dataset.DataType.TypeId, buffer);
        }

        private void H5DWriteInternal<T>(H5DatasetID dataset, T[,] buffer)
        {
            H5DWriteInternal(dataset.DatasetId, dataset.DataType.TypeId, buffer);
        }

        private void H5DWriteInternal<T>(H5DatasetID dataset, T[,,] buffer)
        {
            H5DWriteInternal(dataset.DatasetId, dataset.DataType.TypeId, buffer);
        }

        /// <summary>
        /// Partial writes. hyperslabSpaceId is passed as the memory space and spaceId as the file
        /// space; HDF5 reads the buffer's layout from the memory space and writes into whatever is
        /// selected in the file space.
        /// </summary>
        private void H5DWriteInternal<T>(long datasetId, long typeId, long spaceId, long hyperslabSpaceId, T[] buffer)
        {
            PinPointer(buffer, (ptr) =>
            {
                int status = H5D.write(datasetId, typeId, hyperslabSpaceId, spaceId, H5P.DEFAULT, ptr);
            });
        }

        private void H5DWriteInternal<T>(long datasetId, long typeId, long spaceId, long hyperslabSpaceId, T[,] buffer)
        {
            PinPointer(buffer, (ptr) =>
            {
                int status = H5D.write(datasetId, typeId, hyperslabSpaceId, spaceId, H5P.DEFAULT, ptr);
            });
        }

        /// <summary>
        /// The dataset's current SpaceId is taken as the file space.
        /// </summary>
        private void H5DWriteInternal<T>(H5DatasetID dataset, long hyperslabSpaceId, T[] buffer)
        {
            H5DWriteInternal(dataset.DatasetId, dataset.DataType.TypeId, dataset.SpaceId, hyperslabSpaceId, buffer);
        }
        private void H5DWriteInternal<T>(H5DatasetID dataset, long hyperslabSpaceId, T[,] buffer)
        {
            H5DWriteInternal(dataset.DatasetId, dataset.DataType.TypeId, dataset.SpaceId, hyperslabSpaceId, buffer);
        }


        /// Optimal Chunking - Generates a optimal chunk size.

        private static ulong[] OptimalChunking<T>(T[] values)
        {
            // For strings, a flat 16 bytes per value is used only to choose the chunk length; the
            // stored width is set separately from the longest string.
            int bytesPerVal;
            if (typeof(T) == typeof(string))
            {
                bytesPerVal = 16;
            }
            else
            {
                bytesPerVal = Marshal.SizeOf(typeof(T));
            }

            return OptimalChunking(values.GetLength(0), bytesPerVal);
        }

        private static ulong[] OptimalChunking<T>(T[,] values)
        {
            int bytesPerVal;
            if (typeof(T) == typeof(string))
            {
                bytesPerVal = 16;
            }
            else
            {
                bytesPerVal = Marshal.SizeOf(typeof(T));
            }

            return OptimalChunking(values.GetLength(0), values.GetLength(1), bytesPerVal);
        }

        private static ulong[] OptimalChunking<T>(T[,,] values)
        {
            int bytesPerVal;
            if (typeof(T) == typeof(string))
            {
                bytesPerVal = 16;
            }
            else
            {
                bytesPerVal = Marshal.SizeOf(typeof(T));
            }

            return OptimalChunking(values.GetLength(0), values.GetLength(1), values.GetLength(2), bytesPerVal);
        }

        /// <summary>
        /// Upper bound, in bytes, on the chunks OptimalChunking chooses: 1048576 bytes, that is 1M.
        /// </summary>
        public const int DefaultMaxChunkSizeBytes = 1048576;

        /// <summary>
        /// Halves the chunk length until it fits the byte limit, rounding odd lengths up before
        /// each halving. For 600000 doubles the length goes 600000, 300000, 150000, then 75000,
        /// whose 600000 bytes fit. An empty array gives 0, which is raised to 1.
        /// </summary>
        private static ulong[] OptimalChunking(int datasetLength, int bytesPerVal)
        {
            ulong[] chunkDims = new ulong[1];
            chunkDims[0] = (ulong)(datasetLength);
            while ((ulong)((long)chunkDims[0] * (long)bytesPerVal) > (ulong)DefaultMaxChunkSizeBytes)
            {
                if (chunkDims[0] % 2 == 1)
                {
                    chunkDims[0]++;
                }
                chunkDims[0] = (ulong)((long)chunkDims[0] / 2);
            }
            if (chunkDims[0] == 0)
            {
                chunkDims[0] = 1;
            }
            return chunkDims;
        }

        /// <summary>
        /// Generates a correct chunk size for a given 2D datatype such that the chunk is exactly 1M in size.
        /// </summary>
        public static ulong[] OptimalChunking<T>(int datasetHeight, int datasetWidth)
            where T: struct
        {
            var bytesPerVal = Marshal.SizeOf<T>();
            return OptimalChunking(datasetHeight, datasetWidth, bytesPerVal);
        }

        /// <summary>
        /// Generates a correct chunk size for a given 2D datatype such that the chunk is exactly 1M in size.
        /// </summary>
        private static ulong[] OptimalChunking(int datasetHeight, int datasetWidth, int bytesPerVal)
        {
            // Keeps full rows and fits as many as the limit allows. With 1000 floats per row,
            // 1048576 / 4000 floors to 262 rows, cut to the dataset height when that is smaller. A
            // row larger than the limit floors to 0 and is raised to 1, so such a chunk is larger
            // than the limit.
            ulong[] chunkDims = new ulong[2];
            chunkDims[0] = (ulong)datasetHeight;
            chunkDims[1] = (ulong)datasetWidth;

            // Store complete rows of data if possible. 
            int rowSize = (datasetWidth * bytesPerVal);

            // if it's larger than a chunk, then set it to exactly 1M, if not, 
            chunkDims[0] = Convert.ToUInt64(Math.Floor((double)DefaultMaxChunkSizeBytes / (double)rowSize));
            chunkDims[0] = Math.Min(chunkDims[0], (ulong)datasetHeight);
            chunkDims[0] = Math.Max(chunkDims[0], 1);

            return chunkDims;
        }

        /// <summary>
        /// The variable plane holds one row's bytes, and vol holds one height-by-width slice.
        /// Slices smaller than the limit are grouped: 100 by 100 floats gives 40000 bytes and 26
        /// slices per chunk, capped at the depth. Otherwise each chunk is one slice cut into bands
        /// of rows that fit; 1000 by 1000 floats gives 262 rows.
        /// </summary>
        private static ulong[] OptimalChunking(int datasetDepth, int datasetHeight, int datasetWidth, int bytesPerVal)
        {
            ulong[] chunkDims = new ulong[3];
            chunkDims[0] = (ulong)datasetDepth;
            chunkDims[1] = (ulong)datasetHeight;
            chunkDims[2] = (ulong)datasetWidth;

            var plane = datasetWidth * bytesPerVal;
            var vol = plane * datasetHeight;
            if (vol < DefaultMaxChunkSizeBytes)
            {
                // if it's smaller than a chunk, then make each chunk a plane (or multiple if that's not 1M)
                chunkDims[0] = Convert.ToUInt64(Math.Floor((double)DefaultMaxChunkSizeBytes / (double)vol));
                chunkDims[0] = Math.Min(chunkDims[0], (ulong)datasetDepth);
                chunkDims[0] = Math.Max(chunkDims[0], 1);
            }
            else
            {
                // otherwise fallback to one row at a time strategy:
                chunkDims[0] = 1;
                chunkDims[1] = Convert.ToUInt64(Math.Floor((double)DefaultMaxChunkSizeBytes / (double)plane));
                chunkDims[1] = Math.Min(chunkDims[1], (ulong)datasetHeight);
                chunkDims[1] = Math.Max(chunkDims[1], 1);
            }
            return chunkDims;
        }

        /// <summary>
        /// The result is never below 1, so an array of empty strings still gets a one-byte width.
        /// Null entries count as empty.
        /// </summary>
        private static int GetMaxStringSize(string[] values)
        {
            int maxStringSize = 1;
            for (int i = 0; i < values.GetLength(0); i++)
            {
                var value = values[i] ?? string.Empty;
                var sl = value.Length;
                if (sl > maxStringSize)
                {
                    maxStringSize = sl;
                }
            }
            return maxStringSize;
        }

        /// <summary>
        /// Same rule for a matrix: the widest cell sets the width, and the result is at least 1.
        /// </summary>
        private static int GetMaxStringSize(string[,] values)
        {
            int maxStringSize = 1;
            for (int i = 0; i < values.GetLength(0); i++)
            {
                for (int j = 0; j < values.GetLength(1); j++)
                {
                    int strLen = values[i, j].Length;
                    if (strLen > maxStringSize)
                    {
                        maxStringSize = strLen;
                    }
                }
            }
            return maxStringSize;
        }
        private int GetMaxStringSize(string[,,] values)
        {
            int maxStringSize = 1;
            for (int i = 0; i < values.GetLength(0); i++)
            {
                for (int j = 0; j < values.GetLength(1); j++)
                {
                    for (int k = 0; k < values.GetLength(2); k++)
                    {
                        int strLen = values[i, j, k].Length;
                        if (strLen > maxStringSize)
                        {
                            maxStringSize = strLen;
                        }
                    }
                }
            }
            return maxStringSize;
        }
        
        /// <summary>
        /// Packs each string into a fixed slot of maxStrSize bytes, with slot i starting at i times
        /// maxStrSize. Longer strings are cut and shorter ones leave zeros: for ab and xyz with
        /// width 3, the result is a, b, 0, x, y, z. Null entries become all-zero slots.
        /// </summary>
        private byte[] GetBytes(string[] values, int maxStrSize)
        {
            ASCIIEncoding ascii = new ASCIIEncoding();
            byte[] bytes = new byte[values.Length * maxStrSize];
            for (int i = 0; i < values.Length; i++)
            {
                var value = values[i] ?? string.Empty;

                byte[] ascBytes;
                if (value.Length > maxStrSize)
                {
                    ascBytes = ascii.GetBytes(value.Substring(0, maxStrSize));
                }
                else
                {
                    ascBytes = ascii.GetBytes(value);
                }

                ascBytes.CopyTo(bytes, (i * maxStrSize));
            }
            return bytes;
        }

        private byte[,] GetBytes(string[,] values, int setSize)
        {
            ASCIIEncoding ascii = new ASCIIEncoding();
            // Each row holds columns times setSize bytes, so cell (i, j) takes bytes j*setSize
            // through j*setSize+setSize-1 of row i. The second inner loop writes explicit zero
            // padding after the text.
            byte[,] bytes = new byte[values.GetLength(0), values.GetLength(1) * setSize];
            for (int i = 0; i < values.GetLength(0); i++)
            {
                for (int j = 0; j < values.GetLength(1); j++)
                {
                    byte[] ascBytes = ascii.GetBytes(values[i, j]);
                    int k = 0;
                    for (; k < Math.Min(ascBytes.GetLength(0), setSize); k++)
                    {
                        bytes[i, (j * setSize) + k] = ascBytes[k];
                    }
                    for (int l = k; l < setSize; l++)
                    {
                        bytes[i, (j * setSize) + l] = 0;
                    }
                }
            }
            return bytes;
        }

        private byte[] GetBytes(string[,,] values, int setSize)
        {
            throw new NotImplementedException(values?.ToString() ?? setSize.ToString());
        }

        /// <summary>
        /// Both overloads accept only reference types, so they cover arrays but not value-type
        /// arguments.
        /// </summary>
        private void ThrowIfNull<T>(T arr, string name1)
            where T: class
        {
            if (arr == null)
            {
                throw new ArgumentNullException("Cannot write null value to " + name1);
            }
        }

        private void ThrowIfNull<T>(T arr, string name1, string name2)
            where T: class
        {
            if (arr == null)
            {
                throw new ArgumentNullException("Array", "Cannot write null value to " + name1 + ": " + name2);
            }
        }

        /// <summary>
        /// Builds the containing group's path from every segment except the last and always ends it
        /// with a slash. Parts a, b and c give /a/b/, and a single part gives the root /.
        /// </summary>
        private string GetOneLevelUp(string setOrGroupName)
        {
            string containingGroup = "";
            string[] parts = setOrGroupName.Split(new char[] { '/' });
            StripEmpty(ref parts);
            for (int i = 0; i < parts.Length - 1; i++)
            {
                containingGroup = containingGroup + "/" + parts[i];
            }
            containingGroup = containingGroup + "/";
            return containingGroup;
        }
        #endregion
    }
}
