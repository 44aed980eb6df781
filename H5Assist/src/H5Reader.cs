using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Utility.Extensions;
using Utility.Files;
using Utility.Progress;
using HDF.PInvoke;
using H5Assist.Identifiers;


namespace H5Assist
{
	/// <summary>
	/// The H5Reader class is the primary interaction tool for accessing HDF5 files.
	/// </summary>
	/// <example>
	/// <code>
	/// double[,] fullDataset;
	/// //This will read the entire 2-dimensional dataset (all rows and all columns)
	/// using(H5Reader h5r = new H5Reader(myFile))
	///		h5r.ReadDataset(fullySpecifiedDatasetPath, ref fullDataset);
	/// </code>
	/// </example>
	public partial class H5Reader : IDisposable
	{
		#region Enums
		/// <summary>
		/// Logging settings.  Currently logging doesn't do anything.
		/// </summary>
		[Flags]
		protected enum Log
		{
			None = 0,
			RecordOperation = 1 << 0,
			SafetyChecks = 1 << 1
		}
		#endregion

		#region Accessors
		public long H5FileID => this.FileId;

		public string Filename => _filename;
		#endregion


		internal static readonly string CURRENT_LOCATION = ".";
		/// <summary>
		/// This is "." as bytes, the current-object location used by the by-index and by-name
		/// attribute calls.
		/// </summary>
		internal static readonly byte[] CURRENT_LOCATION_B = { 0x2E };

		/// <summary>
		/// This value is publicly settable and is not applied by any code in this class.
		/// </summary>
		public static int CHUNK_CACHE_SIZE_BYTES = 10 * 1024 * 1024;

		protected static Log _log = Log.SafetyChecks;
		protected long FileId;
		protected string _filename;

		public static string[] PathSeparatorChars = { "/", "\\" };
		public const string Root = "/";
		public const string PathSeparator = "/";


		#region FileLoggingControls
		public static void SetLogging(bool log)
		{
			if (log)
				_log |= Log.RecordOperation;
			else
				_log &= ~Log.RecordOperation;
		}
		public static void SetSafetyChecks(bool val)
		{
			if (val)
				_log |= Log.SafetyChecks;
			else
				_log &= ~Log.SafetyChecks;
		}
		/// <summary>
		/// Safety checks are on by default and control existence, rank and range checks before
		/// reads.
		/// </summary>
		public static bool IsSafetyChecksOn => (_log & Log.SafetyChecks) > 0;
		#endregion

		#region LifeCycle

		/// <summary>
		/// Constructs and opens an H5 file for reading.
		/// </summary>
		/// <param name="filename"></param>
		public H5Reader(string filename) : this(filename, 0, false) {}

		private ConcurrentDictionary<H5DatasetID, long[]> _cachedChunkSizes = new ConcurrentDictionary<H5DatasetID, long[]>();
		/// <summary>
		/// 
		/// </summary>
		/// <param name="fileName"></param>
		/// <param name="cacheSizeBytes">Defaults to 0, which is ignored</param>
		public H5Reader (string fileName, int cacheSizeBytes, bool SWMR_Mode)
		{
			_filename = fileName;
			if (Utility.Files.Paths.FileExistsLong(fileName))
			{
				// Read-only SWMR access is only requested on this path. When a cache size is
				// given, the file is opened with the cache property list and without the SWMR
				// flag.
				if (cacheSizeBytes <= 0)
				{
					uint access = H5F.ACC_RDONLY;
					if (SWMR_Mode)
						access |= H5F.ACC_SWMR_READ;
					FileId = H5F.open(fileName, access);
				}
				else
				{
					// A positive cache size makes the file open with a custom chunk cache instead
					// of the defaults.
					long pListId = this.GetPlistWithCacheSize(cacheSizeBytes);
					FileId = H5F.open(fileName, H5F.ACC_RDONLY, pListId);
					// The file keeps its own copy of the access settings, so the property list can
					// be closed right after opening.
					H5P.close(pListId);
				}
			}
			else
				throw new Exception("Operation failed, does " + fileName + " exist?");
			MarkStackTrace();
		}

		protected H5Reader()
		{
			MarkStackTrace();
		}

		private static H5Reader OpenInMemory(string identifier, int bufferSizeIncrements = 1024)
		{
			// Create file access property list
			long access_plist = H5P.create(H5P.FILE_ACCESS);

			// Set to use core driver to store into memory instead of a file
			int ret = H5P.set_fapl_core(access_plist, (IntPtr)bufferSizeIncrements, 0);
			if (ret < 0)
				throw new Exception("Error setting File Access Property List");

			long fileId = H5F.create(identifier, 0, 0, access_plist);
			if (fileId < 0)
				throw new Exception("Error creating in-memory file.");

			// The access property list is no longer needed once the file has been created.
			H5P.close(access_plist);

			return new H5Reader()
			{
				FileId = fileId,
			};
		}

		private void MarkStackTrace()
		{
		}

		protected long GetPlistWithCacheSize(int cacheSizeBytes)
		{
			long pListId = H5P.create (H5P.FILE_ACCESS);
			// The chunk cache gets 521 hash slots, cacheSizeBytes bytes and a preemption weight of
			// 0.75. The metadata cache element count is passed as 0.
			H5P.set_cache (pListId, 0, (IntPtr) (521), (IntPtr)cacheSizeBytes, 0.75);
			return pListId;
		}

		~H5Reader()
		{
		}

		public void Dispose()
		{
			this._wasClosed = true;
			// The file handle is closed only here. The finalizer does nothing, so a reader that is
			// never disposed keeps its file handle open.
			H5F.close(FileId);
		}
		private bool _wasClosed = false;
		public bool IsDisposed => _wasClosed;
		#endregion


		#region General

		[Conditional("DEBUG")]
		protected void LogOperation(string desc, [CallerMemberName] string function = "")
		{
		}

		public static bool IsValid(string filename)
		{
			try
			{
				using (H5Reader h5r = new H5Reader (filename))
				{

				}
				return true;
			}
			catch (Exception)
			{
				return false;
			}
		}
		#endregion

		#region Attributes


		/// <summary>
		/// Gets the names of all attributes on this group/dataset.
		/// </summary>
		/// <returns></returns>
		public List<string> GetAttributeNames(string objectName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(objectName);
			byte[] nameBuffer;
			H5O.info_t objInfo = new H5O.info_t();
			List<string> names = new List<string>();
			long objId = H5O.open(FileId, objectName);

			//Use the H5O to get a count of how many attributes we have.
			H5O.get_info (objId, ref objInfo);

			// The attribute count comes from the object header and is used to enumerate attributes
			// by index.
			int ct = (int)objInfo.num_attrs; 

			//Set the buffer to a reasonable size to get an attribute name.
			nameBuffer = new byte[20];
			ASCIIEncoding ascii = new ASCIIEncoding ();
			byte[] curLoc = new byte[] { 0x2E };
			for (int i = 0; i <= ct - 1; i++)
			{
				int length = (int) H5A.get_name_by_idx (
					objId, curLoc, H5.index_t.NAME, H5.iter_order_t.NATIVE, (ulong) i, nameBuffer, (IntPtr)nameBuffer.Length);
				// The returned length does not include the terminating null, so one is added to
				// make room for it.
				length++;

				//If this object has more than a 20 char attribute name, reset the buffer to the correct length and retrieve the name.
				if (length > nameBuffer.Length)
				{
					nameBuffer = new byte[length];
					H5A.get_name_by_idx (objId, curLoc, H5.index_t.NAME, H5.iter_order_t.NATIVE, (ulong)i, nameBuffer, (IntPtr)nameBuffer.Length);
				}
				// Names shorter than the buffer are followed by null bytes, which Trim removes.
				names.Add(ascii.GetString(nameBuffer,0, length).Trim(new char[]{Convert.ToChar(0)}));
			}

			H5O.close(objId);
			return names;
		}

		public Type GetAttributeType(string objectName, string attributeName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(objectName + "::" + attributeName);

			long objectId = H5O.open(FileId, objectName);
			if (H5A.exists (objectId, attributeName) <= 0)
				throw new Exception ("Attribute " + attributeName + " DNE.");

			Type toReturn = GetAttributeType(objectId, attributeName);
			H5O.close (objectId);
			return toReturn;
		}

		/// <summary>
		/// Gets the names and Types of all attributes on this group/dataset.
		/// </summary>
		/// <returns></returns>
		public Dictionary<string,Type> GetAttributeNamesAndTypes(string objectName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(objectName);
			Dictionary<string, Type> names = new Dictionary<string, Type>();

			byte[] nameBuffer;
			H5O.info_t objInfo = new H5O.info_t();
			long objId = H5O.open(FileId, objectName);
			//Use the H5O to get a count of how many attributes we have.
			H5O.get_info (objId, ref objInfo);

			int ct = (int)objInfo.num_attrs; 

			//Set the buffer to a reasonable size to get an attribute name.
			nameBuffer = new byte[20];
			ASCIIEncoding ascii = new ASCIIEncoding ();
			byte[] curLoc = new byte[] { 0x2E };
			for (int i = 0; i <= ct - 1; i++)
			{
				int length = (int) H5A.get_name_by_idx (
					objId, curLoc, H5.index_t.NAME, H5.iter_order_t.NATIVE, (ulong) i, nameBuffer, (IntPtr)nameBuffer.Length);
				// The extra byte is for the terminating null, as in GetAttributeNames.
				length++;
				//If this object has more than a 20 char attribute name, reset the buffer to the correct length and retrieve the name.
				if (length > nameBuffer.Length)
				{
					nameBuffer = new byte[length];
					H5A.get_name_by_idx (objId, curLoc, H5.index_t.NAME, H5.iter_order_t.NATIVE, (ulong)i, nameBuffer, (IntPtr)nameBuffer.Length);
				}

				string curName = ascii.GetString(nameBuffer,0, length).Trim(new char[]{Convert.ToChar(0)});

				// Each attribute is opened again by name to read its type and rank.
				Type t = GetAttributeType (objId, curName);
				names[curName] = t;
			}

			H5O.close(objId);
			return names;
		}

		/// <summary>
		/// Returns the number of dimensions of the specified attribute.
		/// </summary>
		/// <param name="objectName"></param>
		/// <param name="AttributeName"></param>
		/// <returns></returns>
		public int GetAttributeNDims(string objectName, string AttributeName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(objectName + "::" + AttributeName);
			long objId = H5O.open(FileId, objectName);
			long attributeId = H5A.open(objId, AttributeName);
			long spaceId = H5A.get_space(attributeId);
			int dimCt = H5S.get_simple_extent_ndims(spaceId);
			H5A.close(attributeId);
			H5S.close(spaceId);
			H5O.close(objId);
			return dimCt;
		}

		public int GetNumAttributes(string datasetOrGroupName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(datasetOrGroupName);
			long objID = H5O.open(FileId, datasetOrGroupName);
			int count = this.GetNumAttributes(objID);
			H5O.close(objID);
			return count;
		}

		private int GetNumAttributes(long objID)
		{
			H5O.info_t o = new H5O.info_t();
			H5O.get_info(objID, ref o);
			return (int)o.num_attrs;
		}
		#endregion



		#region SplitRead
		public static int ColumnChunkSize(int dsetHeight, int dsetWidth, int maxBytesPerWrite, int bytesPerValue)
		{
			int bytesPerCol = dsetHeight * bytesPerValue;
			// This is the number of full-height columns that fit into maxBytesPerWrite, rounded
			// up, at least 1 and at most the width. Height 1000 with 4-byte values is 4000 bytes
			// per column, so 1 MiB gives ceil(262.1) = 263 columns.
			return Math.Max( Math.Min((int)Math.Ceiling((double)maxBytesPerWrite / (double)bytesPerCol), dsetWidth), 1);
		}
		public static int RowChunkSize(int dsetHeight, int dsetWidth, int maxBytesPerWrite, int bytesPerValue)
		{
			int bytesPerRow = dsetWidth * bytesPerValue;
			// This is the same calculation as ColumnChunkSize, counted in full-width rows and
			// limited to the height.
			return Math.Max( Math.Min((int)Math.Ceiling((double)maxBytesPerWrite / (double)bytesPerRow), dsetHeight), 1);
		}

		/// <summary>
		/// Gets the Chunk size of the specified dataset.  If the dataset is not found, or the compression property list is not correct, this will return an empty list.
		/// </summary>
		/// <param name="datasetName"></param>
		/// <returns></returns>
		public long[] GetChunkSize(string datasetName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(datasetName);
			if ((_log & Log.SafetyChecks) > 0)
				this.EnsureDatasetExists(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName, false, true, true, 0))
			{
				return this.GetChunkSize(dset);
			}
		}

		public long[] GetChunkSize(H5DatasetID dataset)
		{
			var spaceId = dataset.SpaceId;
			var pListId = dataset.CreatePropertyListId;

			int nDims = H5S.get_simple_extent_ndims(spaceId);
			ulong[] listBuf = new ulong[nDims];
			try
			{ 
				// get_chunk fills the shape only for chunked datasets. If the call fails, an
				// empty array is returned instead.
				if (H5P.get_chunk(pListId, nDims, listBuf) < 0)
					listBuf = new ulong[0];
			}
			catch
			{
				listBuf = new ulong[0];
			}
			return UlongToLong(listBuf);
		}

		protected static long[] UlongToLong(ulong[] arr)
		{
			long[] toReturn = new long[arr.Length];
			for (int i = 0; i < arr.Length; i++)
				toReturn[i] = (long)arr[i];
			return toReturn;
		}

		protected static ulong[] LongToULong(long[] arr)
		{
			ulong[] toReturn = new ulong[arr.Length];
			for (int i = 0; i < arr.Length; i++)
				toReturn[i] = (ulong)arr[i];
			return toReturn;
		}

		public long[] GetCachedChunkSize(H5DatasetID dataset)
		{
			// The lookup without a lock serves chunk shapes that are already cached. A miss
			// computes the shape under the lock and stores it, and a repeated computation only
			// overwrites an equal value.
			if (_cachedChunkSizes.TryGetValue(dataset, out long[] value))
				return value;
			lock (_cachedChunkSizes)
			{
				var chunkSize = this.GetChunkSize(dataset);
				_cachedChunkSizes[dataset] = chunkSize;
				return chunkSize;
			}
		}
		#endregion

		#region General
		/// <summary>
		/// Gets the names of groups directly within the specified group path.
		/// </summary>
		/// <param name="groupName"></param>
		/// <returns></returns>
		/// <example>
		/// H5R h5r = new H5R ("MyFile.h5");
		/// //Get all group names in the root group.
		/// List<string> names = h5r.GetGroupName ("/");
		/// </example>
		public List<string> GetGroupNames(string groupPath)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(groupPath);
			return this.GetLinkNames(groupPath, H5O.type_t.GROUP);
		}

		public List<string> GetFullyQualifiedGroupNames(string groupPath)
		{
			string prefix = groupPath;
			if (!prefix.EndsWith("/") && !prefix.EndsWith("\\"))
				prefix += "/";
			var names = this.GetGroupNames(groupPath);
			for (int i = 0; i < names.Count; i++)
				names[i] = prefix + names[i];
			return names;
		}

		/// <summary>
		/// Gets the names of datasets directly within the specified group path.
		/// </summary>
		/// <param name="groupName"></param>
		/// <returns></returns>
		/// <example>
		/// H5R h5r = new H5R ("MyFile.h5");
		/// //Get all dataset names in the root group.
		/// List<string> names = h5r.GeDatasetName ("/");
		/// </example>
		public List<string> GetDatasetNames(string groupPath)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(groupPath);
			return this.GetLinkNames(groupPath, H5O.type_t.DATASET);
		}

		public List<string> GetFullyQualifiedDatasetNames(string groupPath)
		{
			string prefix = groupPath;
			if (!prefix.EndsWith("/") && !prefix.EndsWith("\\"))
				prefix += "/";
			var names = this.GetDatasetNames(groupPath);
			for (int i = 0; i < names.Count; i++)
				names[i] = prefix + names[i];
			return names;
		}

		protected List<string> GetLinkNames(string groupPath, H5O.type_t linkType)
		{
			if ((_log & Log.SafetyChecks) > 0)
				this.EnsureGroupExists(groupPath);
			using (var grp = H5GroupID.Open(this.FileId, groupPath))
			{
				return grp.GetLinkNames(linkType);
			}
		}

		public static string GetParentGroupName(string groupOrDataset)
		{
			// Root and empty paths have no parent, so they return an empty string rather than a
			// path.
			if (string.IsNullOrEmpty(groupOrDataset) || groupOrDataset == Root)
				return string.Empty;
			// Splitting on both separator styles and dropping empty parts normalizes doubled or
			// trailing separators. For "/a/b/c" the result is "/a/b/", and for a top-level "/a" it
			// is "/".
			string[] hierarchy = groupOrDataset.Split(PathSeparatorChars, StringSplitOptions.RemoveEmptyEntries);
			string parentGroup = PathSeparator;
			for (int i = 0; i < hierarchy.Length - 1; i++)
				parentGroup += hierarchy[i] + PathSeparator;
			return parentGroup;
		}

		/// <summary>
		/// Gets the number of dimensions of dataset 'datasetName' in file 'filename'.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <returns></returns>
		public int GetDatasetNDims(string datasetName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(datasetName);
			if ((_log & Log.SafetyChecks) > 0)
				this.EnsureDatasetExists(datasetName);
			using (var dataset = H5DatasetID.Open(FileId, datasetName, false, true, false, 0))
				return H5S.get_simple_extent_ndims(dataset.SpaceId);
		}

		/// <summary>
		/// For dataset 'datasetName' in opened 'FileId', find the number of total elements in dimension 'element'
		/// </summary>
		/// <param name="datasetName">path to dataset</param>
		/// <returns> returns array containing dimensions in the specified order </returns>
		public long[] GetDatasetDimensions(string datasetName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(datasetName);
			if ((_log & Log.SafetyChecks) > 0)
				this.EnsureDatasetExists(datasetName);
			using (var dataset = H5DatasetID.Open(FileId, datasetName, false, true, false, 0))
			{
				return this.GetDatasetDimensions(dataset);
			}
		}

		public long[] GetDatasetDimensions(H5DatasetID dataset)
		{
			return UlongToLong(GetDimensions(dataset.SpaceId));
		}

		/// <summary>
		/// Gets the type of dataset 'datasetName' in file 'filename'.  Only works on simple Datatypes it would seem.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <returns></returns>
		public Type GetDatasetType(string datasetName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(datasetName);
			if ((_log & Log.SafetyChecks) > 0)
				this.EnsureDatasetExists(datasetName);
			using (var dataset = H5DatasetID.Open(FileId, datasetName, true, false, false, 0))
			{
				return H5DataTypeID.TypeConvert(dataset, 0);
			}
		}


		public bool PathIsExternalLink(string absolutePath)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(absolutePath);
			if(!ObjectExists(absolutePath))
				return false;
			H5L.info_t linkInfo = new H5L.info_t ();
			// True only when the link query succeeds and the link type is external.
			return !( H5L.get_info(FileId, absolutePath, ref linkInfo) == -1 || linkInfo.type != H5L.type_t.EXTERNAL);
		}

		public bool TryGetExternalLinkValue(string absolutePath, out string fileName, out string dataSet)
		{
			fileName = "";
			dataSet = "";
			if (!this.PathIsExternalLink(absolutePath))
				return false;
			H5L.info_t linkInfo = new H5L.info_t ();
			H5L.get_info (this.FileId, absolutePath, ref linkInfo);
			
			byte[] read_buf = new byte[linkInfo.u.val_size.ToInt32 ()];
			// The buffer is pinned so that get_val can write into it through a raw address. The
			// handle must be freed afterward.
			GCHandle gch = GCHandle.Alloc (read_buf, GCHandleType.Pinned);
			H5L.get_val(FileId, absolutePath, gch.AddrOfPinnedObject(), linkInfo.u.val_size);
			// The external link value is split at null bytes. Piece 1 is used as the file name and
			// piece 2 as the object path, and piece 0 is whatever comes before the first null.
			string[] retStrings = Encoding.Default.GetString(read_buf).Split(new char[] {'\0'});
			fileName = retStrings [1];
			dataSet = retStrings [2];
			gch.Free ();
			return true;
		}


		/// <summary>
		/// Checks whether the specified path exists and is a group.
		/// </summary>
		/// <returns></returns>
		public bool ExistsAsGroup(string absolutePath)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(absolutePath);
			return this.ObjectOfTypeExists (absolutePath, H5O.type_t.GROUP);
		}

		/// <summary>
		/// Checks whether the specified path exists and is a dataset.
		/// </summary>
		/// <returns></returns>
		public bool ExistsAsDataset(string absolutePath)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(absolutePath);
			return this.ObjectOfTypeExists (absolutePath, H5O.type_t.DATASET);
		}

		public bool ExistsAsAttribute(string absolutePath, string attributeName)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogAttributeOperation<object>(absolutePath, attributeName);
			if (!ObjectExists(absolutePath))
				return false;
			long objId = H5O.open(FileId, absolutePath);
			// "." refers to the object that was just opened, so the attribute name is resolved on
			// that object itself.
			int exists = H5A.exists_by_name (objId, CURRENT_LOCATION, attributeName);
			H5O.close(objId);
			return exists > 0;
		}

		private bool ObjectOfTypeExists(string absolutePath, H5O.type_t dsetOrGroup)
		{
			if (!ObjectExists(absolutePath))
				return false;
			H5O.info_t info = new H5O.info_t ();
			H5O.get_info_by_name (FileId, absolutePath, ref info);
			// get_info_by_name follows the path, so an existing path of the other kind returns
			// false.
			if (info.type == dsetOrGroup)
				return true;
			return false;
		}

		protected bool ObjectExists(string path)
		{
			if (string.IsNullOrEmpty(path))
				return false;
			// Each path prefix is checked in turn, because HDF5's link existence check fails
			// instead of returning false when an intermediate group is missing. For "/a/b/c" the
			// checks are "a", "a/b" and "a/b/c".
			string[] hierarchy = path.Split(new char[] { '/' });
			StripEmpty(ref hierarchy);
			string curPath = "";
			foreach (string next in hierarchy)
			{
				if (curPath.Length > 0)
					curPath += "/";
				curPath += next;

				try
				{
					if (H5L.exists(FileId, curPath) <= 0)
						return false;
				}
				catch
				{
					return false;
				}
			}
			return true;
		}


		public int GetCacheSize()
		{
			int mdcNElements = 0;
			IntPtr rdcNElements = IntPtr.Zero;
			IntPtr rdcNBytes = IntPtr.Zero;
			double preemption = 0;
			var access = H5F.get_access_plist(this.FileId);
			H5P.get_cache(access, ref mdcNElements, ref rdcNElements, ref rdcNBytes, ref preemption);
			H5P.close(access);
			// The cache size returned is the raw data chunk cache size in bytes, not the metadata
			// cache size.
			return (int)rdcNBytes;
		}
		#endregion

		#region AttributeRead

		/// <summary>
		/// A helper function for performing basic integrity checks for dataset existence, quieting the logging, etc.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="objectName"></param>
		/// <param name="attributeName"></param>
		private void AttributePreCheck<T>(string objectName, string attributeName, [CallerMemberName] string callerName = "")
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogAttributeOperation<T>(objectName, attributeName);
			if ((_log & Log.SafetyChecks) > 0)
			{
				this.EnsureAttributeExists(objectName, attributeName, callerName);
			}
		}

		private void AttributeIntegrityCheck<T>(H5AttributeID attr, int nDims, [CallerMemberName] string callerName = "")
		{
			// Attribute checks always run and do not depend on the safety check flag.
			if (H5S.get_simple_extent_ndims(attr.SpaceId) != nDims)
				throw new IncorrectDimensionException(attr.ObjectName + "." + attr.AttributeName, nDims, callerName);
			if (!attr.DataType.TypeMatches<T>())
				throw new IncorrectTypeException(attr.ObjectName + "." + attr.AttributeName, typeof(T), callerName);
		}

		protected void LogAttributeOperation<T>(string objectName, string attributeName, [CallerMemberName] string callerName = "")
		{
		}


		/// <summary>
		/// A helper function for pinning the pointer and abstracting the H5 call, which must occur in a pinned context.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="attributeId"></param>
		/// <param name="typeId"></param>
		/// <param name="buffer"></param>
		private void H5AReadInternal<T>(long attributeId, long typeId, T[] buffer)
		{
			this.PinPointer (buffer, (genericPtr) => H5A.read (attributeId, typeId, genericPtr));
		}
		private void H5AReadInternal<T>(long attributeId, long typeId, T[,] buffer)
		{
			this.PinPointer (buffer, (genericPtr) => H5A.read (attributeId, typeId, genericPtr));
		}
		private void H5AReadInternal<T>(long attributeId, long typeId, T[,,] buffer)
		{
			this.PinPointer (buffer, (genericPtr) => H5A.read (attributeId, typeId, genericPtr));
		}

		#region Scalar
		/// <summary>
		/// Reads an attribute scalar in the specified filename at the objectName/attributeName
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="objectName"></param>
		/// <param name="attributeName"></param>
		/// <param name="value"></param>
		public void ReadAttributeScalar<T>(string objectName, string attributeName,  ref T value)
		{
			AttributePreCheck<T>(objectName, attributeName);
			using (var att = H5AttributeID.Open(FileId, objectName, attributeName))
			{
				AttributeIntegrityCheck<T> (att, 0);
				long attributeId = att.AttributeId;
				long typeId = att.DataType.TypeId;
				long spaceId = att.SpaceId;
				// A scalar string attribute is fixed-length, so its byte size comes from the type
				// and the trailing nulls are removed.
				if (typeof(T) == typeof(string))
				{
					ASCIIEncoding ascii = new ASCIIEncoding ();
					//Before doing any data reading, we have to know how big our string is. 
					IntPtr length = H5T.get_size (typeId);
					byte[] nameBuffer = new byte[(int)length];
					H5AReadInternal (attributeId, typeId, nameBuffer);
					//string is null padded, remove any extra bytes. 
					value = (T)(object)ascii.GetString (nameBuffer).Trim (new char[] { Convert.ToChar (0) });
				}
				else
				{
					// Numeric scalars are read into a one-element array because the native read
					// needs a pinned buffer.
					T[] intBuf = new T[1];
					H5AReadInternal (attributeId, typeId, intBuf);
					value = intBuf [0];
				}
			}
		}
		#endregion

		#region 1d
		/// <summary>
		/// This reads an attribute (name ==  attributeName) and puts the value into the passed in 'values' array.
		/// This function redimensions the array as necessary, so to be sure of the attribute dimensions reread the
		/// 'values' array dimensions after this function completes.
		/// 
		/// Currently only supports 1-dimensional arrays, int, float, double, and string.
		/// </summary>
		/// <example>
		/// H5R.Log = true;
		/// H5R mH5File = new H5R (this.TestFilePath);
		/// int[] myReadKey = null;
		/// mH5File.ReadAttribute(folder, SequenceManifestAttribute, ref myReadKey);
		/// </example>
		/// <param name="filename"></param>
		/// <param name="objectName"></param>
		/// <param name="attributeName"></param>
		/// <param name="values"></param>
		public void ReadAttribute<T>(string objectName, string attributeName,  ref T[] values)
		{
			AttributePreCheck<T> (objectName, attributeName);
			using (var att = H5AttributeID.Open(FileId, objectName, attributeName))
			{
				this.AttributeIntegrityCheck<T> (att, 1);

				att.GetNativeIDs(out long attId, out long nativeTypeId, out long spaceId);
				ulong[] size = EnsureFullSize (spaceId, ref values);
				if (values.GetType () == typeof(string[]))
				{
					// Each string takes strLengthInBytes bytes, so the byte buffer is count ×
					// size.
					int strLengthInBytes = (int)H5T.get_size (nativeTypeId);
					byte[] byteValues = new byte[
						Convert.ToInt32(size[0]) * strLengthInBytes];
					H5AReadInternal (attId, nativeTypeId, byteValues);
					this.ParseString (size, byteValues, strLengthInBytes, values);
				}
				else
				{
					H5AReadInternal (attId, nativeTypeId, values);
				}
			}
		}
		#endregion

		#region 2d
		/// <summary>
		/// This reads an attribute (name ==  attributeName) and puts the value into the passed in 'values' array.
		/// This function redimensions the array as necessary, so to be sure of the attribute dimensions reread the
		/// 'values' array dimensions after this function completes.
		/// 
		/// Currently only supports 2-dimensional arrays, int, float, double, and string.
		/// </summary>
		/// <example>
		/// H5R.Log = true;
		/// H5R mH5File = new H5R (this.TestFilePath);
		/// int[,] myReadKey = null;
		/// mH5File.ReadAttribute(folder, SequenceManifestAttribute, ref myReadKey);
		/// </example>
		/// <param name="filename"></param>
		/// <param name="objectName"></param>
		/// <param name="attributeName"></param>
		/// <param name="values"></param>
		public void ReadAttribute<T>(string objectName, string attributeName,  ref T[,] values)
		{
			AttributePreCheck<T> (objectName, attributeName);
			using (var att = H5AttributeID.Open(FileId, objectName, attributeName))
			{
				this.AttributeIntegrityCheck<T> (att, 2);
				long attId, nativeTypeId, spaceId;
				att.GetNativeIDs(out attId, out nativeTypeId, out spaceId);
				ulong[] size = EnsureFullSize (spaceId, ref values);
				if (values.GetType () == typeof(string[,]))
				{
					int strLengthInBytes = (int)H5T.get_size (nativeTypeId);
					byte[,] byteValues = new byte[
						Convert.ToInt32(size[0]), 
						Convert.ToInt32(size[1]) * strLengthInBytes];
					H5AReadInternal (attId, nativeTypeId, byteValues);
					this.ParseString (size, byteValues, strLengthInBytes, values);
				}
				else
				{
					H5AReadInternal (attId, nativeTypeId, values);
				}
			}
		}
		#endregion

		#region 3d
		/// <summary>
		/// This reads an attribute (name ==  attributeName) and puts the value into the passed in 'values' array.
		/// This function redimensions the array as necessary, so to be sure of the attribute dimensions reread the
		/// 'values' array dimensions after this function completes.
		/// 
		/// Currently only supports 3-dimensional arrays, int, float, double.
		/// </summary>
		/// <example>
		/// H5R.Log = true;
		/// H5R mH5File = new H5R (this.TestFilePath);
		/// int[,] myReadKey = null;
		/// mH5File.ReadAttribute(folder, SequenceManifestAttribute, ref myReadKey);
		/// </example>
		/// <param name="filename"></param>
		/// <param name="objectName"></param>
		/// <param name="attributeName"></param>
		/// <param name="values"></param>
		public void ReadAttribute<T>(string objectName, string attributeName,  ref T[,,] values)
		{
			// 3D string attributes are rejected before any file access.
			if (typeof(string) == typeof(T))
				throw new NotImplementedException ("3D string attributes are not supported.");
			AttributePreCheck<T>(objectName, attributeName);
			using (var att = H5AttributeID.Open(FileId, objectName, attributeName))
			{
				this.AttributeIntegrityCheck<T> (att, 3);
				long attributeId, typeId, spaceId;
				att.GetNativeIDs(out attributeId, out typeId, out spaceId);
				this.EnsureFullSize (spaceId, ref values);
				H5AReadInternal (attributeId, typeId, values);
			}
		}
		#endregion

		public bool TryReadAttributeScalar<T>(string objectName, string attributeName, ref T value)
		{
			// Every failure, including a type or rank mismatch, is reported as false rather than
			// thrown.
			try
			{
				if (!ExistsAsAttribute(objectName, attributeName))
					return false;
				this.ReadAttributeScalar(objectName, attributeName, ref value);
				return true;
			}
			catch
			{
				return false;
			}
		}

		public bool TryReadAttribute<T>(string objectName, string attributeName, ref T[] values)
		{
			try
			{
				if (!ExistsAsAttribute(objectName, attributeName))
					return false;
				this.ReadAttribute(objectName, attributeName, ref values);
				return true;
			}
			catch
			{
				return false;
			}
		}

		public bool TryReadAttribute<T>(string objectName, string attributeName, ref T[,] values)
		{
			try
			{
				if (!ExistsAsAttribute(objectName, attributeName))
					return false;
				this.ReadAttribute(objectName, attributeName, ref values);
				return true;
			}
			catch
			{
				return false;
			}
		}

		public bool TryReadAttribute<T>(string objectName, string attributeName, ref T[,,] values)
		{
			try
			{
				if (!ExistsAsAttribute(objectName, attributeName))
					return false;
				this.ReadAttribute(objectName, attributeName, ref values);
				return true;
			}
			catch
			{
				return false;
			}
		}

		public bool TryReadEnum<T>(string objectName, string attributeName, out T value) where T : struct, System.Enum
		{
			try
			{
				if (!ExistsAsAttribute(objectName, attributeName))
				{
					value = default;
					return false;
				}
				if (this.GetAttributeType(objectName, attributeName) != typeof(string))
				{
					value = default;
					return false;
				}
				string val = string.Empty;
				this.ReadAttributeScalar(objectName, attributeName, ref val);
				// The string value is turned back into the enum through the DiskNameAttribute
				// mapping. If that fails, false is returned.
				return Utility.Extensions.DiskNameAttribute.TryDeserialize<T>(val, out value);
			}
			catch
			{
				value = default;
				return false;
			}
		}

		public float TryReadSingleAttributeScalar(string setOrGroupName, string attributeName, float defaultValue = float.NaN)
		{
			float toReturn = 0;
			if (this.TryReadAttributeScalar(setOrGroupName, attributeName, ref toReturn))
				return toReturn;
			return defaultValue;
		}

		public string TryReadStringAttributeScalar(string setOrGroupName, string attributeName, string defaultValue = "")
		{
			string toReturn = "";
			if (this.TryReadAttributeScalar(setOrGroupName, attributeName, ref toReturn))
				return toReturn;
			return defaultValue;
		}

		public Dictionary<string, object> ReadAllAttributes(string dsetOrGroupname)
		{
			Dictionary<string, object> data = new Dictionary<string, object>();
			if (!this.ObjectExists(dsetOrGroupname))
				return data;
			foreach (var pair in this.GetAttributeNamesAndTypes(dsetOrGroupname))
			{
				string name = pair.Key;
				Type type = pair.Value;
				// An attribute whose type cannot be mapped is recorded with a null value so that
				// its name still appears.
				if (type == null)
				{
					data.Add(name, null);
					continue;
				}
				int rank = 0;
				if (type.IsArray)
				{
					rank = type.GetArrayRank();
				}
				// For array attributes, the element type is what selects the typed read below.
				if (rank >= 1)
					type = type.GetElementType();
				if (rank == 0)
				{
					if (type == typeof(byte))
					{
						byte value = 0;
						this.ReadAttributeScalar(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(short))
					{
						short value = 0;
						this.ReadAttributeScalar(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(int))
					{
						int value = 0;
						this.ReadAttributeScalar(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(long))
					{
						long value = 0;
						this.ReadAttributeScalar(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(float))
					{
						float value = 0;
						this.ReadAttributeScalar(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(double))
					{
						double value = 0;
						this.ReadAttributeScalar(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(string))
					{
						string value = "";
						this.ReadAttributeScalar(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(bool))
					{
						bool value = false;
						this.ReadAttributeScalar(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
				}
				else if (rank == 1)
				{
					if (type == typeof(byte))
					{
						byte[] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(short))
					{
						short[] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(int))
					{
						int[] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(long))
					{
						long[] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(float))
					{
						float[] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(double))
					{
						double[] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(string))
					{
						string[] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(bool))
					{
						bool[] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
				}
				else if (rank == 2)
				{
					if (type == typeof(byte))
					{
						byte[,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(short))
					{
						short[,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(int))
					{
						int[,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(long))
					{
						long[,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(float))
					{
						float[,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(double))
					{
						double[,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(string))
					{
						string[,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(bool))
					{
						bool[,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
				}
				else if (rank == 3)
				{
					if (type == typeof(byte))
					{
						byte[,,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(short))
					{
						short[,,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(int))
					{
						int[,,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(long))
					{
						long[,,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(float))
					{
						float[,,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(double))
					{
						double[,,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(string))
					{
						string[,,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
					if (type == typeof(bool))
					{
						bool[,,] value = null;
						this.ReadAttribute(dsetOrGroupname, name, ref value);
						data.Add(name, value);
						continue;
					}
				}
			}
			return data;
		}


		#endregion

		#region H5DRead



		/// <summary>
		/// A helper function for performing basic integrity checks for dataset existence, quieting the logging, etc.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="datasetName"></param>
		protected void DatasetPreCheck<T>(string datasetName, [CallerMemberName] string callerName = "")
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogDatasetOperation<T>(datasetName);
			if ((_log & Log.SafetyChecks) > 0)
			{
				// With safety checks on, a missing dataset fails with a clear error before any
				// native open.
				if (!this.ExistsAsDataset(datasetName))
                    throw new ObjectNotFoundException(datasetName, callerName);
			}
		}

		private void DatasetIntegrityCheck<T>(H5DatasetID dset, int nDims, [CallerMemberName] string callerName = "")
		{
			// When safety checks are off, rank and type are not verified, and the native read
			// converts whatever the file holds into the buffer type.
			if ((_log & Log.SafetyChecks) == 0)
				return;
			if (H5S.get_simple_extent_ndims(dset.SpaceId) != nDims)
				throw new IncorrectDimensionException(dset.DatasetName, nDims, callerName);
			// The type is compared against the stored datatype, not the native one used for the
			// read.
			if (!H5DataTypeID.TypeMatch<T>(dset.DataType.TypeId))
				throw new IncorrectTypeException(dset.DatasetName, typeof(T), callerName);
		}

		private void LogDatasetOperation<T>(string objectName, [CallerMemberName] string callerName = "")
		{
		}
		#endregion

		#region H5DRead

		/// <summary>
		/// A helper function for pinning the pointer and abstracting the H5 call, which must occur in a pinned context.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="attributeId"></param>
		/// <param name="typeId"></param>
		/// <param name="buffer"></param>
		protected void H5DReadInternal<T>(long datasetId, long typeId, T[] buffer)
		{
			this.PinPointer (buffer, (ptr) => H5D.read (datasetId, typeId, H5S.ALL, H5S.ALL, H5P.DEFAULT, ptr));
		}
		protected void H5DReadInternal<T>(long datasetId, long typeId, T[,] buffer)
		{
			this.PinPointer (buffer, (ptr) => H5D.read (datasetId, typeId, H5S.ALL, H5S.ALL, H5P.DEFAULT, ptr));
		}
		protected void H5DReadInternal<T>(long datasetId, long typeId, T[,,] buffer)
		{
			this.PinPointer (buffer, (ptr) => H5D.read (datasetId, typeId, H5S.ALL, H5S.ALL, H5P.DEFAULT, ptr));
		}

		protected void H5DReadInternal<T>(long datasetId, long typeId, long spaceId, long hyperslabSpaceId, T[] buffer)
		{
			this.PinPointer (buffer, (ptr) => H5D.read (datasetId, typeId, hyperslabSpaceId, spaceId, H5P.DEFAULT, ptr));
		}
		protected void H5DReadInternal<T>(long datasetId, long typeId, long spaceId, long hyperslabSpaceId, T[,] buffer)
		{
			this.PinPointer (buffer, (ptr) => H5D.read (datasetId, typeId, hyperslabSpaceId, spaceId, H5P.DEFAULT, ptr));
		}
		protected void H5DReadInternal<T>(long datasetId, long typeId, long spaceId, long hyperslabSpaceId, T[,,] buffer)
		{
			this.PinPointer (buffer, (ptr) => H5D.read (datasetId, typeId, hyperslabSpaceId, spaceId, H5P.DEFAULT, ptr));
		}


		/// <summary>
		/// For a given open file (fileId), read the entire dataset 'datasetName' into 'values'.  Currently supports 1d
		/// arrays of int, float, and double.  Don't currently have a mechanism for verifying length of values.
		/// </summary>
		/// <example>
		/// H5R h5r = new H5R("TestFile.h5");
		/// short[] dayNum = null;
		/// h5r.ReadDataset(folder + ds.DayNumName, ref dayNum);
		/// </example>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="values"></param>
		public void ReadDataset<T>(string datasetName, ref T[] values)
		{
			DatasetPreCheck<T>(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				DatasetIntegrityCheck<T>(dset, 1);
				long dataId, nativeDatatypeId, spaceID;
				dset.GetNativeIDs(out dataId, out nativeDatatypeId, out spaceID);
				ulong[] size = EnsureFullSize (spaceID, ref values);
				// An empty dataset leaves an empty array and makes no native read.
				if (values.Length == 0)
					return;
				if (typeof(T) == typeof(string))
				{

					// Fixed-length strings are read as one byte block of count × string size and
					// then split at null bytes.
					int strLengthInBytes = (int)H5T.get_size (nativeDatatypeId);
					byte[] byteValues = new byte[
						Convert.ToInt32(size[0]) * strLengthInBytes];
					H5DReadInternal (dataId, nativeDatatypeId, byteValues);
					this.ParseString (size, byteValues, strLengthInBytes, values);
				}
				else
				{
					H5DReadInternal (dataId, nativeDatatypeId, values);
				}
			}
		}

		/// <summary>
		/// For a given open file (fileId), read the entire dataset 'datasetName' into 'values'.  Currently supports 1d
		/// arrays of int, float, and double.  Don't currently have a mechanism for verifying length of values.
		/// </summary>
		/// <example>
		/// H5R h5r = new H5R("TestFile.h5");
		/// short[] dayNum = null;
		/// h5r.ReadDataset(folder + ds.DayNumName, ref dayNum);
		/// </example>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="values"></param>
		public void ReadDatasetAs<T>(string datasetName, ref T[] values) where T : System.IConvertible
		{
			DatasetPreCheck<T>(datasetName);
			var type = GetDatasetType(datasetName);
			if(type == typeof(T))
			{
				ReadDataset(datasetName, ref values);
				return;
			}
			Array buff = null;
			if(type == typeof(byte))
			{
				byte[] buff2 = null;
				ReadDataset(datasetName, ref buff2);
				buff = buff2;
			}
			else if (type == typeof(short))
			{
				short[] buff2 = null;
				ReadDataset(datasetName, ref buff2);
				buff = buff2;
			}
			else if (type == typeof(int))
			{
				int[] buff2 = null;
				ReadDataset(datasetName, ref buff2);
				buff = buff2;
			}
			else if (type == typeof(long))
			{
				long[] buff2 = null;
				ReadDataset(datasetName, ref buff2);
				buff = buff2;
			}
			else
			{
				throw new NotImplementedException();
			}

			// The converted array is reused only when its length already matches the source.
			if (values == null || values.Length != buff.Length)
				values = new T[buff.Length];
			for(int i=0; i<buff.Length; i++)
			{
				// Each element goes through IConvertible, so a narrowing target can throw
				// OverflowException on values that do not fit.
				values[i] = (T)Convert.ChangeType(buff.GetValue(i), typeof(T));
			}
		}

		/// <summary>
		/// For a given open file (fileId), read the entire dataset 'datasetName' into 'values'.  Currently supports 2d
		/// arrays of int, float, and double.  Don't currently have a mechanism for verifying length of values.  If 'values'
		/// is null, then reinitializes the array.
		/// </summary>
		/// <example>
		/// H5R h5r = new H5R("TestFile.h5");
		/// short[,] dayNum = null;
		/// h5r.ReadDataset(folder + ds.DayNumName, ref dayNum);
		/// </example>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="values"></param>
		public void ReadDataset<T>(string datasetName, ref T[,] values)
		{
			DatasetPreCheck<T>(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				DatasetIntegrityCheck<T>(dset, 2);
				long dataId, nativeDatatypeId, spaceID;
				dset.GetNativeIDs(out dataId, out nativeDatatypeId, out spaceID);
				ulong[] size = EnsureFullSize (spaceID, ref values);
				if (values.Length == 0)
					return;
				if (values.GetType () == typeof(string[,]))
				{
					int strLengthInBytes = (int)H5T.get_size (nativeDatatypeId);
					// Each row of strings is stored as one contiguous byte row of columns × string
					// size.
					byte[,] byteValues = new byte[size[0], size[1] * (ulong)strLengthInBytes];
					H5DReadInternal (dataId, nativeDatatypeId, byteValues);
					this.ParseString (size, byteValues, strLengthInBytes, values);
				}
				else
					H5DReadInternal (dataId, nativeDatatypeId, values);
			}
		}

		/// <summary>
		/// For a given open file (fileId), read the entire dataset 'datasetName' into 'values'.  Currently supports 3d
		/// arrays of int, float, and double.  Don't currently have a mechanism for verifying length of values.  If 'values'
		/// is null, then this function reinitializes the array.  Also, this function will redimension the array if it has
		/// incorrect dimensions or is uninitialized.
		/// </summary>
		/// <example>
		/// H5R h5r = new H5R("TestFile.h5");
		/// short[,] dayNum = null;
		/// h5r.ReadDataset(folder + ds.DayNumName, ref dayNum);
		/// </example>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="values"></param>
		public void ReadDataset<T>(string datasetName, ref T[,,] values)
		{
			DatasetPreCheck<T>(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				DatasetIntegrityCheck<T>(dset, 3);
				long dataId, nativeDatatypeId, spaceID;
				dset.GetNativeIDs(out dataId, out nativeDatatypeId, out spaceID);
				ulong[] size = EnsureFullSize (spaceID, ref values);
				if (values.Length == 0)
					return;
				if (values.GetType () == typeof(string[,,]))
				{
					int strLengthInBytes = (int)H5T.get_size (nativeDatatypeId);
					byte[,,] byteValues = new byte[size[0], size[1], size[2] * (ulong)strLengthInBytes];
					H5DReadInternal (dataId, nativeDatatypeId, byteValues);
					this.ParseString (size, byteValues, strLengthInBytes, values);
				}
				else
					H5DReadInternal (dataId, nativeDatatypeId, values);
			}
		}
		#endregion

		#region Reading Slices

		protected void GetHyperslabRowDims(int startRow, int numRows, ulong[] size, out ulong[] hyperslabDims, out ulong[] offset)
		{
			GetHyperslab2DDims(startRow, numRows, 0, (int)size[1], out hyperslabDims, out offset);
		}

		private void GetHyperslabColDims(int startCol, int numCols, ulong[] size, out ulong[] hyperslabDims, out ulong[] offset)
		{
			GetHyperslab2DDims(0, (int)size[0], startCol, numCols, out hyperslabDims, out offset);
		}

		private void GetHyperslab2DDims(int startRow, int numRows, int startCol, int numCols, out ulong[] hyperslabDims, out ulong[] offset)
		{
			hyperslabDims = new ulong[2];
			hyperslabDims[0] = (ulong)numRows;
			hyperslabDims[1] = (ulong)numCols;
			offset = new ulong[2];
			offset[0] = (ulong)startRow;
			offset[1] = (ulong)startCol;
		}

		private void GetHyperslab1DDims(int startElement, int numElements, out ulong[] hyperslabDims, out ulong[] offset)
		{
			hyperslabDims = new ulong[1];
			hyperslabDims[0] = (ulong)numElements;
			offset = new ulong[1];
			offset[0] = (ulong)startElement;
		}

		private void RowColArgCheck(int startRow, int numRows, int startCol, int numCols,  ulong[] size, string datasetName, [CallerMemberName] string callerName = "")
		{
			if (startRow < 0)
				throw new ArgumentException("ERROR: Must have a non-negative starting row for reading dataset: " + datasetName + " in " + callerName);
			if (numRows <= 0)
				throw new ArgumentException("ERROR: Must have a positive row count for reading dataset: " + datasetName + " in " + callerName);
			if (startCol < 0)
				throw new ArgumentException("ERROR: Must have a non-negative starting column for reading dataset: " + datasetName + " in " + callerName);
			if (numCols <= 0)
				throw new ArgumentException("ERROR: Must have a positive column count for reading dataset: " + datasetName + " in " + callerName);
			if(startRow >= (int)size[0])
				throw new ArgumentException("Start row is beyond extent of dataset: " + datasetName + " in " + callerName);
			if(numRows > (int)size[0]-startRow)
				throw new ArgumentException("Start row + number of rows goes beyond extent of dataset: " + datasetName + " in " + callerName);
			if(startCol >= (int)size[1])
				throw new ArgumentException("Start column is beyond extent of dataset: " + datasetName + " in " + callerName);
			if(numCols > (int)size[1]-startCol)
				throw new ArgumentException("Start column + number of columns goes beyond extent of dataset: " + datasetName + " in " + callerName);
		}

		private void ElementArgCheck(int startElement, int numElements, ulong[] size, string datasetName, [CallerMemberName] string callerName = "")
		{
			if (startElement < 0)
				throw new ArgumentException("ERROR: Must have a non-negative starting element for reading dataset: " + datasetName + " in " + callerName);
			if (numElements <= 0)
				throw new ArgumentException("ERROR: Must have a positive element count for reading dataset: " + datasetName + " in " + callerName);
			if(startElement >= (int)size[0])
				throw new ArgumentException("Start element is beyond extent of dataset: " + datasetName + " in " + callerName);
			if(numElements > (int)size[0] - startElement)
				throw new ArgumentException("Start element + number of elements goes beyond extent of dataset: " + datasetName + " in " + callerName);
		}

		/// <summary>
		/// this function will read a specified row of the specified dataset of the specified file.  Pass 'values' by reference.
		/// To save code, the function will reinitialize the 'values' array if it is not the proper length.  Currently only supports
		/// 1 and 2 dimensional datasets.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="dsetName"></param>
		/// <param name="row"></param>
		/// <param name="values"></param>
		public void ReadRow<T>(string dsetName, int row, ref T[,] values)
		{
			this.ReadRows (dsetName, row, 1, ref values);
		}

		public void ReadRow<T>(H5DatasetID d, int row, ref T[,] values)
		{
			this.ReadRows (d, row, 1, ref values);
		}

		/// <summary>
		/// Reads the specified rows specified in the original call to H5R
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="dsetName"></param>
		/// <param name="startRow"></param>
		/// <param name="numRows"></param>
		/// <param name="values"></param>
		public void ReadRows<T>(string datasetName, int startRow, int numRows, ref T[,] values)
		{
			if (typeof(T) == typeof(string))
			{
				var values1 = (string[,])(object)values;
				this.ReadStringRows (datasetName, startRow, numRows, ref values1);
				values = (T[,])(object)values1;
				return;
			}
			this.DatasetPreCheck<T>(datasetName);
			Utility.ETWLogger.Log.StartH5Read(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				DatasetIntegrityCheck<T>(dset, 2);
				long dsetId, nativeId, spaceId;
				dset.GetNativeIDs(out dsetId, out nativeId, out spaceId);
				ulong[] size = GetDimensions(spaceId);
				if ((_log &Log.SafetyChecks) > 0)
					this.RowColArgCheck (startRow, numRows, 0, (int)size[1], size, datasetName);
				ulong[] hyperslabDims, offset;
				this.GetHyperslabRowDims (startRow, numRows, size, out hyperslabDims, out offset);
				this.RedimIfNecessary (ref values, hyperslabDims);
				using (var hyperslab = H5HyperslabID.Open(spaceId, hyperslabDims, offset))
				{
					// The memory space argument is the full file space, while the hyperslab
					// selects the rows in the file.
					this.H5DReadInternal (dsetId, nativeId, spaceId, hyperslab.SpaceId, values);
				}

			}
			// The byte count logged is the element count times the managed size of T.
			Utility.ETWLogger.Log.EndH5Read(datasetName,values.Length * Marshal.SizeOf<T>());
		}

		public T[,] ReadRows<T>(string datasetName, int startRow, int numRows)
		{
			T[,] buff = null;
			this.ReadRows(datasetName, startRow, numRows, ref buff);
			return buff;
		}

		public T[,] ReadRows<T>(H5DatasetID d, int startRow, int numRows)
		{
			T[,] buff = null;
			this.ReadRows(d, startRow, numRows, ref buff);
			return buff;
		}

		public H5DatasetID OpenDataset(string datasetName, int cacheSizeInBytes = 0)
		{
			this.DatasetPreCheck<object>(datasetName);
			return H5DatasetID.Open(this.FileId, datasetName, true, true, true, cacheSizeInBytes);
		}

		public void ReadRows<T>(H5DatasetID dataset, int startRow, int numRows, ref T[,] values)
		{
			if (typeof(T) == typeof(string))
				throw new NotImplementedException();
			this.DatasetIntegrityCheck<T>(dataset, 2);
			Utility.ETWLogger.Log.StartH5Read("{ID}" + dataset.DatasetId.ToString());
			long dsetId, nativeId, spaceId;
			dataset.GetNativeIDs(out dsetId, out nativeId, out spaceId);
			ulong[] size = GetDimensions(spaceId);
			if ((_log &Log.SafetyChecks) > 0)
				this.RowColArgCheck (startRow, numRows, 0, (int)size[1], size, dataset.DatasetName);
			ulong[] hyperslabDims, offset;
			this.GetHyperslabRowDims (startRow, numRows, size, out hyperslabDims, out offset);
			this.RedimIfNecessary (ref values, hyperslabDims);
			using (var hyperslab = H5HyperslabID.Open(spaceId, hyperslabDims, offset))
			{
				this.H5DReadInternal (dsetId, nativeId, spaceId, hyperslab.SpaceId, values);
			}
			Utility.ETWLogger.Log.EndH5Read("{ID}" + dataset.DatasetId.ToString(), values.Length * Marshal.SizeOf<T>());
		}

		public void ReadRows<T>(string datasetName, IList<int> startRows, ref T[,] values)
		{
			// Each start row is read as a single row.
			this.ReadRows(datasetName, startRows, Enumerable.Repeat(1, startRows.Count).ToList(), ref values);
		}

		/// <summary>
		/// Reads and concatentates matrixes of specified rows, where startRow[i] is the first row of the i'th matrix to be read,
		/// and numRows[i] is the number of rows to read.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="datasetName"></param>
		/// <param name="startRow"></param>
		/// <param name="numRows"></param>
		/// <param name="values"></param>
		public void ReadRows<T>(string datasetName, IList<int> startRows, IList<int> numRows, ref T[,] values)
		{
			if (startRows == null || numRows == null || (startRows.Count != numRows.Count))
				throw new ArgumentException("StartRows/NumRows are invalid.");
			this.DatasetPreCheck<T>(datasetName);
			Utility.ETWLogger.Log.StartH5Read(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				DatasetIntegrityCheck<T>(dset, 2);
				long dsetId, nativeId, spaceId;
				dset.GetNativeIDs(out dsetId, out nativeId, out spaceId);
				ulong[] size = GetDimensions(spaceId);
				if ((_log &Log.SafetyChecks) > 0)
				{
					for (int i = 0; i < startRows.Count; i++)
					{
						int curStartRow = startRows [i];
						int curNumRows = numRows [i];
						this.RowColArgCheck (curStartRow, curNumRows, 0, (int)size[1], size, datasetName);
					}
				}
				// The combined hyperslab decides the output shape, so values is resized only after
				// it is built.
				using (var hyperslab = H5HyperslabID.CreateComplexRows(startRows, numRows, size, spaceId))
				{
					this.RedimIfNecessary (ref values, hyperslab.Dimensions);
					this.H5DReadInternal (dsetId, nativeId, spaceId, hyperslab.SpaceId, values);
				}
			}
			Utility.ETWLogger.Log.EndH5Read(datasetName, values.Length * Marshal.SizeOf<T>());
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="datasetName"></param>
		/// <param name="rowIdx"></param>
		/// <param name="values"></param>
		public void ReadRow<T>(string datasetName, int rowIdx, ref T[] values)
		{
			if (typeof(T) == typeof(string))
			{
				var tmpStrings = (string[])(object)values;
				this.ReadStringRow (datasetName, rowIdx, ref tmpStrings);
				values = (T[])(object)tmpStrings;
				return;
			}

			DatasetPreCheck<T>(datasetName);

			Utility.ETWLogger.Log.StartH5Read(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				this.ReadRow (dset, rowIdx, ref values);
			}
			Utility.ETWLogger.Log.EndH5Read(datasetName, values.Length * Marshal.SizeOf<T>());
		}
		public void ReadRow<T>(H5DatasetID dataset, int rowIdx, ref T[] values)
		{
			this.DatasetIntegrityCheck<T>(dataset, 2);
			long dsetId = dataset.DatasetId;
			long nativeId = dataset.DataType.TypeId;
			long spaceId = dataset.SpaceId;
			ulong[] size = GetDimensions(spaceId);
			if ((_log &Log.SafetyChecks) > 0)
				this.RowColArgCheck (rowIdx, 1, 0, (int)size[1], size, dataset.DatasetName);
			ulong[] hyperslabDims, offset;
			this.GetHyperslabRowDims (rowIdx, 1, size, out hyperslabDims, out offset);
			// A one-row selection is held in a one-dimensional array sized to the column count.
			ulong[] tmpDims = {hyperslabDims[1]};
			this.RedimIfNecessary (ref values, tmpDims);
			using (var hyperslab = H5HyperslabID.Open(spaceId, hyperslabDims, offset))
			{
				this.H5DReadInternal (dsetId, nativeId, spaceId, hyperslab.SpaceId, values);
			}
		}

		/// <summary>
		/// This function can be used to get rows of strings, as opposed to numbers.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="dsetName"></param>
		/// <param name="row"></param>
		/// <param name="numRows"></param>
		/// <param name="values"></param>
		public void ReadStringRows(string datasetName, int startRow, int numRows, ref string[,] values)
		{
			this.DatasetPreCheck<string>(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				this.DatasetIntegrityCheck<string>(dset, 2);
				ulong[] size = GetDimensions(dset.SpaceId);
				if ((_log &Log.SafetyChecks) > 0)
					this.RowColArgCheck (startRow, numRows, 0, (int)size[1], size, datasetName);
				ulong[] hyperslabDims, offset;
				this.GetHyperslabRowDims (startRow, numRows, size, out hyperslabDims, out offset);
				// values is resized to the hyperslab shape, and ParseString fills exactly that
				// shape.
				this.RedimIfNecessary (ref values, hyperslabDims);
				byte[,] byteValues = null;
				int strLengthInBytes = (int)H5T.get_size (dset.DataType.TypeId);
				using (var hyperslab = H5HyperslabID.Open(dset.SpaceId, hyperslabDims, offset))
				{
					byteValues = new byte[
						Convert.ToInt32(hyperslabDims[0]), 
						Convert.ToInt32(hyperslabDims[1]) * strLengthInBytes];
					this.H5DReadInternal (dset.DatasetId, dset.DataType.TypeId, dset.SpaceId, hyperslab.SpaceId, byteValues);
				}
				this.ParseString (hyperslabDims, byteValues, strLengthInBytes, values);

			}
		}

		/// <summary>
		/// This function can be used to get rows of strings, as opposed to numbers.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="dsetName"></param>
		/// <param name="row"></param>
		/// <param name="numRows"></param>
		/// <param name="values"></param>
		public void ReadStringRow(string datasetName, int row, ref string[] values)
		{
			this.DatasetPreCheck<string>(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				this.DatasetIntegrityCheck<string>(dset, 2);
				ulong[] size = GetDimensions(dset.SpaceId);
				if ((_log &Log.SafetyChecks) > 0)
					this.RowColArgCheck (row, 1, 0, (int)size[1], size, datasetName);
				ulong[] hyperslabDims, offset;
				this.GetHyperslabRowDims (row, 1, size, out hyperslabDims, out offset);
				ulong[] tmpDims = {hyperslabDims[1]};
				this.RedimIfNecessary (ref values, tmpDims);
				byte[] byteValues = null;
				int strLengthInBytes = (int)H5T.get_size (dset.DataType.TypeId);
				using (var hyperslab = H5HyperslabID.Open(dset.SpaceId, hyperslabDims, offset))
				{
					byteValues = new byte[
						Convert.ToInt32(hyperslabDims[1]) * strLengthInBytes];
					this.H5DReadInternal (dset.DatasetId, dset.DataType.TypeId, dset.SpaceId, hyperslab.SpaceId, byteValues);
				}
				this.ParseString (tmpDims, byteValues, strLengthInBytes, values);
			}
		}

		/// <summary>
		/// For a given H5R object, read the specified Dataset and send back a matrix of the specified column.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="colIdx"></param>
		/// <param name="values"></param>
		public void ReadColumn<T>(string datasetName, int colIdx, ref T[] values)
		{
			T[,] buffer = null;
			this.ReadColumn (datasetName, colIdx, ref buffer);
			if (values == null || values.Length != buffer.GetLength (0))
				values = new T[buffer.GetLength (0)];
			// A column read as [rows, 1] has the same row-major layout as a flat array of rows
			// elements, so one BlockCopy moves it.
			int stride = Marshal.SizeOf (typeof(T));
			System.Buffer.BlockCopy (buffer, 0, values, 0, values.Length * stride);
		}

		/// <summary>
		/// For the given File (opened), read the column specified from datasetName into 'values'.  The array is reinitialized
		/// if it is null or not the correct length.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="colIdx"></param>
		/// <param name="values"></param>
		public void ReadColumn<T>(string datasetName, int colIdx, ref T[,] values)
		{
			this.ReadColumns(datasetName, colIdx, 1, ref values);
		}

		/// <summary>
		/// For a given H5R object, read the specified Dataset and send back a matrix of the specified column.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="colIdx"></param>
		/// <param name="values"></param>
		public void ReadColumn<T>(H5DatasetID dataset, int colIdx, ref T[] values)
		{
			T[,] buffer = null;
			this.ReadColumn (dataset, colIdx, ref buffer);
			if (values == null || values.Length != buffer.GetLength (0))
				values = new T[buffer.GetLength (0)];
			int stride = Marshal.SizeOf<T>();
			System.Buffer.BlockCopy (buffer, 0, values, 0, values.Length * stride);
		}

		/// <summary>
		/// For the given File (opened), read the column specified from datasetName into 'values'.  The array is reinitialized
		/// if it is null or not the correct length.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="colIdx"></param>
		/// <param name="values"></param>
		public void ReadColumn<T>(H5DatasetID dataset, int colIdx, ref T[,] values)
		{
			this.ReadColumns(dataset, colIdx, 1, ref values);
		}

		/// <summary>
		/// For the given File (opened), read a block of columns from the specified dataset.  The array is reinitialized
		/// if it is null or not the correct size.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="colIdx"></param>
		/// <param name="values"></param>
		public void ReadColumns<T>(string datasetName, int startCol, int numCols, ref T[,] values)
		{
			DatasetPreCheck<T>(datasetName);
			using (H5DatasetID dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				this.ReadColumns (dset, startCol, numCols, ref values);
			}
		}

		/// <summary>
		/// For the given File (opened), read a block of columns from the specified dataset.  The array is reinitialized
		/// if it is null or not the correct size.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="colIdx"></param>
		/// <param name="values"></param>
		public void ReadColumns<T>(H5DatasetID dataset, int startCol, int numCols, ref T[,] values)
		{
			DatasetIntegrityCheck<T>(dataset, 2);
			long dsetId, nativeId, spaceId;
			dataset.GetNativeIDs(out dsetId, out nativeId, out spaceId);
			ulong[] size = GetDimensions(spaceId);
			if ((_log &Log.SafetyChecks) > 0)
				this.RowColArgCheck (0, (int)size[0], startCol, numCols, size, dataset.DatasetName);
			ulong[] hyperslabDims, offset;
			this.GetHyperslabColDims (startCol, numCols, size, out hyperslabDims, out offset);
			this.RedimIfNecessary (ref values, hyperslabDims);
			using (var hyperslab = H5HyperslabID.Open(spaceId, hyperslabDims, offset))
			{
				this.H5DReadInternal (dsetId, nativeId, spaceId, hyperslab.SpaceId, values);
			}
		}

		/// <summary>
		/// For the given File (opened), read a block of columns from the specified dataset.  The array is reinitialized
		/// if it is null or not the correct size.  start/num columns are specified by-list.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="colIdx"></param>
		/// <param name="values"></param>
		public void ReadColumns<T>(string dsetName, List<int> startColumns, ref T[,] values)
		{
			List<int> numCols = new List<int> (startColumns.Count);
			// One column is added per start index, so both lists stay the same length.
			for (int i = 1; i <= startColumns.Count; i++)
				numCols.Add (1);
			this.ReadColumns<T>(dsetName, startColumns, numCols, ref values);
		}

		/// <summary>
		/// For the given File (opened), read a block of columns from the specified dataset.  The array is reinitialized
		/// if it is null or not the correct size.
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="datasetName"></param>
		/// <param name="colIdx"></param>
		/// <param name="values"></param>
		public void ReadColumns<T>(string datasetName, List<int> startColumns, List<int> numColumns, ref T[,] values)
		{
			if (startColumns == null || numColumns == null || startColumns.Count != numColumns.Count)
				throw new ArgumentException ("StartColumns/NumColumns are invalid.");
			this.DatasetPreCheck<T> (datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				this.DatasetIntegrityCheck<T>(dset, 2);
				long dsetId, nativeId, spaceId;
				dset.GetNativeIDs(out dsetId, out nativeId, out spaceId);
				ulong[] size = GetDimensions(spaceId);
				if ((_log &Log.SafetyChecks) > 0)
				{
					for (int i = 0; i < startColumns.Count; i++)
					{
						int curStartRow = startColumns [i];
						int curNumRows = numColumns [i];
						// Every row is selected, so only the column ranges get checked.
						this.RowColArgCheck (0, (int)size[0], curStartRow, curNumRows, size, datasetName);
					}
				}
				using (var hyperslab = H5HyperslabID.CreateComplexColumns(startColumns, numColumns, size, spaceId))
				{
					this.RedimIfNecessary (ref values, hyperslab.Dimensions);
					this.H5DReadInternal (dsetId, nativeId, spaceId, hyperslab.SpaceId, values);
				}
			}
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="datasetName"></param>
		/// <param name="startElement"></param>
		/// <param name="numElements"></param>
		/// <param name="values"></param>
		public void ReadElements<T>(string datasetName, int startElement, int numElements, ref T[] values)
		{
			if (typeof(T) == typeof(string))
			{
				var tmpStrings = (string[])(object)values;
				this.ReadStringElements (datasetName, startElement, numElements, ref tmpStrings);
				values = (T[])(object)tmpStrings;
				return;
			}

			this.DatasetPreCheck<T> (datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				this.DatasetIntegrityCheck<T>(dset, 1);
				long dsetId, nativeId, spaceId;
				dset.GetNativeIDs(out dsetId, out nativeId, out spaceId);
				ulong[] size = GetDimensions(dset.SpaceId);
				if ((_log &Log.SafetyChecks) > 0)
					this.ElementArgCheck (startElement, numElements, size, datasetName);
				ulong[] hyperslabDims, offset;
				this.GetHyperslab1DDims (startElement, numElements, out hyperslabDims, out offset);
				this.RedimIfNecessary (ref values, hyperslabDims);
				using (var hyperslab = H5HyperslabID.Open(spaceId, hyperslabDims, offset))
				{
					this.H5DReadInternal (dsetId, nativeId, spaceId, hyperslab.SpaceId, values);
				}
			}
		}

		/// <summary>
		/// 
		/// </summary>
		/// <param name="datasetName"></param>
		/// <param name="startElement"></param>
		/// <param name="numElements"></param>
		/// <param name="values"></param>
		public void ReadStringElements(string datasetName, int startElement, int numElements, ref string[] values)
		{
			this.DatasetPreCheck<string>(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				this.DatasetIntegrityCheck<string>(dset, 1);
				ulong[] size = GetDimensions(dset.SpaceId);
				if ((_log &Log.SafetyChecks) > 0)
					this.ElementArgCheck (startElement, numElements, size, datasetName);
				ulong[] hyperslabDims, offset;
				this.GetHyperslab1DDims (startElement, numElements, out hyperslabDims, out offset);
				this.RedimIfNecessary (ref values, hyperslabDims);
				using (var hyperslab = H5HyperslabID.Open(dset.SpaceId, hyperslabDims, offset))
				{
					int strLengthInBytes = (int)H5T.get_size (dset.DataType.TypeId);
					byte[] byteValues = new byte[
						Convert.ToInt32(hyperslabDims[0]) * strLengthInBytes];
					this.H5DReadInternal (dset.DatasetId, dset.DataType.TypeId, dset.SpaceId, hyperslab.SpaceId, byteValues);
					this.ParseString (hyperslabDims, byteValues, strLengthInBytes, values);
				}
			}
		}

		/// <summary>
		/// Reads a compound dataset into a dictionary definition object.
		/// </summary>
		/// <param name="datasetName"></param>
		/// <returns></returns>
		public Dictionary<CompoundFieldDefinition, Array> ReadCompoundElements(string datasetName)
		{
			this.DatasetPreCheck<CompoundFieldDefinition>(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				long dsetId, nativeId, spaceId;
				dset.GetNativeIDs(out dsetId, out nativeId, out spaceId);
				ulong[] size = GetDimensions(dset.SpaceId);
				// A compound dataset is read as raw bytes, one element size per record, and
				// unpacked field by field afterward.
				int byteCt = dset.DataType.GetSize() * (int)size[0];
				byte[] byteValues = new byte[byteCt];
				this.H5DReadInternal (dsetId, nativeId, byteValues);
				return DebyteifyObjects (byteValues, dset.DataType);
			}
		}

		public CompoundDataset ReadCompoundDataset(string datasetName)
		{
			return new CompoundDataset(this.ReadCompoundElements(datasetName));
		}

		/// <summary>
		/// Will retrieve a series of bytes (note byte values) to be read into values array.
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="datasetName"></param>
		/// <param name="startElement"></param>
		/// <param name="numElements"></param>
		/// <param name="values"></param>
		public void MultiReadElements<T>(string datasetName, IList<int> startElements, IList<int> numElements, ref T[] values)
		{
			if(startElements == null || numElements == null || startElements.Count != numElements.Count)
				throw new ArgumentException ("StartElements/NumElements are invalid.");

			// The pre-check and integrity check use T as the element type.
			this.DatasetPreCheck<T>(datasetName);
			using (var dset = H5DatasetID.Open(this.FileId, datasetName))
			{
				this.DatasetIntegrityCheck<T>(dset, 1);
				ulong[] size = GetDimensions(dset.SpaceId);
				if ((_log &Log.SafetyChecks) > 0)
				{
					for (int i = 0; i < startElements.Count; i++)
						this.ElementArgCheck(startElements[i], numElements[i], size, datasetName);
				}
				// The element counts are passed before the starts here, matching
				// CreateComplexElements' parameter order.
				using(var hyperslab = H5HyperslabID.CreateComplexElements(numElements, startElements, size, dset.SpaceId))
				{
					this.RedimIfNecessary(ref values, hyperslab.Dimensions);
					this.H5DReadInternal(dset.DatasetId, dset.DataType.TypeId, dset.SpaceId, hyperslab.SpaceId, values);
				}
			}
		}

		/// <summary>
		/// Jagged Datasets store a list of info values that index into separate dataset.
		/// For instance, at an intersection, the datasets may be stored as such:
		/// 
		/// - [Intersection1/Info] = [0, 30, 0, 27, 0, 64, ...]
		/// - [Intersection1/Lights/Values] = [789, 1289, 1401, 1, 5, 12, 23, 45, 67, ...]
		/// 
		/// _elements_ are passed in as (rowIdx/elementIdx) and (startElement, numElements)
		/// 
		/// (rowIdx/elementIdx) identifies the N'th elementth in the infoDataset.  Notice there are 2 values
		/// stored in the dataset (start+numElements), which identify what elements to read from the valuesDataset
		/// 
		/// For example:
		/// 
		/// 	string infoDataset = "/Intersection1/Info";
		///		string valueDataset = "/Intersection1/Lights/Values";
		///		int elementIdx = 1;
		///		List<int> lightValues = new List<int>();
		///		reader.ReadJaggedLine(infoDataset, valueDataset, elementIdx, ref lightValues);
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="infoDataset"></param>
		/// <param name="valuesDataset"></param>
		/// <param name="element"></param>
		/// <param name="values"></param>
		public void ReadJaggedLine<T>(string infoDataset, string valuesDataset, int element, ref T[] values)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(infoDataset);
			int[,] infoBuffer = null;
			this.ReadRow<int>(infoDataset, element, ref infoBuffer);
			// Each info row holds the start in column 0 and the count in column 1. Rows are read
			// as two-dimensional to get both values.
			int start = infoBuffer[0, 0];
			int numElements = infoBuffer[0, 1];
			this.ReadElements(valuesDataset, start, numElements, ref values);
		}

		/// <summary>
		/// Jagged Datasets store a list of info values that index into separate dataset.
		/// For instance, at an intersection, the datasets may be stored as such:
		/// 
		/// - [Intersection1/Info] = [0, 30, 0, 27, 0, 64, ...]
		/// - [Intersection1/Lights/Values] = [789, 1289, 1401, 1, 5, 12, 23, 45, 67, ...]
		/// 
		/// Rows are passed in as (rowIdx/elementIdx) and (startRow, numRows)
		/// 
		/// (rowIdx/elementIdx) identifies the N'th elementth in the infoDataset.  Notice there are 2 values
		/// stored in the dataset (startRow+numRows), which identify what rows to read from the valuesDataset.
		/// 
		/// This method will redimension values if it is null, or has dimensions [0][0]
		/// 
		/// For example:
		/// 
		/// string infoDataset = "/Intersection1/Info";
		/// string valueDataset = "/Intersection1/Lights/Values";
		/// int rowIdx = 1;
		/// List<int> lightValues = new List<int>();
		/// reader.ReadJaggedLine(infoDataset, valueDataset, rowIdx, ref lightValues);
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="infoDataset"></param>
		/// <param name="valuesDataset"></param>
		/// <param name="element"></param>
		/// <param name="values"></param>
		public void ReadJaggedLine<T>(string infoDataset, string valuesDataset, int element, ref T[,] values)
		{
			if ((_log & Log.RecordOperation) > 0)
				this.LogOperation(infoDataset);
			int[,] infoBuffer = null;
			this.ReadRow<int>(infoDataset, element, ref infoBuffer);
			int start = infoBuffer[0, 0];
			int numRows = infoBuffer[0, 1];
			// The info row's start and count select rows from the values dataset, not elements.
			this.ReadRows(valuesDataset, start, numRows, ref values);
		}

		/// <summary>
		/// My, what a convoluted reader!
		/// </summary>
		/// <typeparam name="T"></typeparam>
		/// <param name="infoDataset"></param>
		/// <param name="valueDataset"></param>
		/// <param name="nextElement"></param>
		public void ReadJagged<T>(string infoDataset, string valueDataset, Action<T[,]> nextElement)
		{
			if (!ExistsAsDataset(infoDataset))
				throw new ArgumentException(infoDataset + " does not exist.");
			if (!ExistsAsDataset(valueDataset))
				throw new ArgumentException(valueDataset + " does not exist.");
			int[,] infoBuffer = null;
			this.ReadDataset(infoDataset, ref infoBuffer);
			// There is one callback per info row, so an info dataset with N rows produces N
			// callbacks in row order.
			int iterations = infoBuffer.GetLength(0);
			// The values dataset is opened once for the loop and reused for every row range.
			using (var dataset = OpenDataset(valueDataset))
			{
				for (int i = 0; i < iterations; i++)
				{ 
					var curElement = infoBuffer[i,0];
					var curLength = infoBuffer[i,1];
					T[,] res = null;
					// A fresh array is passed each time, so every callback receives its own
					// buffer.
					ReadRows(dataset, curElement, curLength, ref res);
					nextElement(res);
				}
			}
		}
		#endregion

		#region ChunkReading

		public void ReadChunkDirect<T>(H5DatasetID dataset, int[] chunkIndex, ref T[] values)
		{
			// The ref parameter cannot be captured by the lambda, so the array passes through a
			// local and is written back after the call.
			var tmpValues = values;
			//This nested action allows us to call the method in non-xy dims
			this.ReadChunkDirectInternal<T>(dataset, chunkIndex, (memStream, chunkDims) =>
			{
				this.RedimIfNecessary(ref tmpValues, chunkDims);
				this.DecompressTile<T>(memStream, tmpValues);
			});
			values = tmpValues;
		}
		public void ReadChunkDirect<T>(H5DatasetID dataset, int[] chunkIndex, ref T[,] values)
		{
			var tmpValues = values;
			//This nested action allows us to call the method in non-xy dims
			this.ReadChunkDirectInternal<T>(dataset, chunkIndex, (memStream, chunkDims) =>
			{
				this.RedimIfNecessary(ref tmpValues, chunkDims);
				this.DecompressTile<T>(memStream, tmpValues);
			});
			values = tmpValues;
		}
		public void ReadChunkDirect<T>(H5DatasetID dataset, int[] chunkIndex, ref T[,,] values)
		{
			var tmpValues = values;
			//This nested action allows us to call the method in non-xy dims
			this.ReadChunkDirectInternal<T>(dataset, chunkIndex, (memStream, chunkDims) =>
			{
				this.RedimIfNecessary(ref tmpValues, chunkDims);
				this.DecompressTile<T>(memStream, tmpValues);
			});
			values = tmpValues;
		}

		public void ReadChunks<T>(H5DatasetID dataset, int[] chunkStartIndex, int[] chunkCount, out T[][] values)
		{
			//chunkStartIndex is n-dimensional index of where we start
			//chunkCount is n-dimensional offset for how many chunks to read
			//eg, if chunkStartIndex = [0,0,0] and chunkCount = [2,5,8] it means read the ([0,1][0,4][0,7]) chunks
			if (chunkStartIndex == null || chunkCount == null || chunkStartIndex.Length != chunkCount.Length)
				throw new ArgumentException("Chunk start index and chunk count need to be the same length.");
			// Each chunk index dimension runs from its start to start plus count.
			int[] iterators = new int[chunkStartIndex.Length];
			for (int i = 0; i < chunkStartIndex.Length; i++)
			{
				int startI = chunkStartIndex[i];
				int count = chunkCount[i];
				for (int x = startI; x < startI + count; x++)
				{

				}
			}

			throw new NotImplementedException();
		}
		//http://www.ncl.ucar.edu/Support/talk_archives/2014/0426.html
		private void ReadChunkDirectInternal<T>(H5DatasetID dataset, int[] chunkIndex, Action<MemoryStream,long[]> DecompressAction)
		{
			// The filter mask is passed by ref so that read_chunk can report which filters were
			// skipped for this chunk. The value set here is only its starting value.
			uint filter_mask = 1;

			// The chunk shape is cached per dataset, so repeated direct reads skip the
			// property-list query. The same shape is also handed to the decompress action to size
			// the output array.
			long[] chunkSizeLong = GetCachedChunkSize(dataset);
			ulong[] elementIndex = new ulong[chunkIndex.Length];
			for (int i = 0; i < chunkIndex.Length; i++)
				elementIndex [i] = (ulong)chunkIndex [i] * (ulong)chunkSizeLong [i];

			//Use get_chunk_storage_size so we don't allocate a new buffer each time.
			ulong chunkSize = 0;
			// The element index is pinned with fixed because get_chunk_storage_size takes a raw
			// pointer to the coordinate array.
			unsafe
			{
				fixed (ulong* ptrElementIndex = elementIndex)
					H5D.get_chunk_storage_size(dataset.DatasetId, ptrElementIndex, ref chunkSize);
			}

			// Each thread keeps its own scratch buffer, so parallel callers never share one.
			var buffer = _compressionBuffers.Value;
			if (buffer.Length < (int)chunkSize)
			{
				// The buffer grows to twice the needed size so that a few slightly larger chunks
				// later on do not each force a new allocation. It never shrinks, so it stays as
				// large as the biggest chunk read on that thread.
				buffer = new byte[chunkSize * 2];
				_compressionBuffers.Value = buffer;
			}
			this.PinPointer(buffer, (ptr) => 
				H5Assist.Chunking.Advanced.read_chunk (dataset.DatasetId, 0, elementIndex, ref filter_mask, ptr));

			//This is some nasty voodoo we have to take into account since compression is turned on.
			int offset = 0;
			// Chunks come back from the file still carrying the zlib wrapper, but DeflateStream
			// only reads a raw deflate stream. A leading 0x78 is the first byte of a zlib header,
			// so the two header bytes are skipped. The second byte pattern is handled the same
			// way. Any other first byte is passed through from offset zero.
			if (buffer[0] == 0x78)
				offset = 2;
			else if (buffer[0] == 0x58 && buffer[1] == 0x85)
				offset = 2;

			// The stream covers only the stored bytes of this chunk, minus any skipped header. The
			// rest of the reused buffer may still hold bytes from an earlier, larger chunk.
			using (MemoryStream memStream = new MemoryStream (buffer, offset, (int)chunkSize - offset))
			{
				// chunkSizeLong is the full chunk shape, so edge chunks are also decompressed at
				// full size, including their padding.
				DecompressAction (memStream, chunkSizeLong);
			}
		}

		/// <summary>
		/// Every thread starts with a 256-byte buffer, which ReadChunkDirectInternal enlarges on
		/// demand.
		/// </summary>
		protected static ThreadLocal<byte[]> _compressionBuffers = new ThreadLocal<byte[]>(() => new byte[256]);

		private void DecompressTile<T>(Stream compStream, Array buf)
		{
			// The scratch array is sized to the uncompressed byte count of the target array. A
			// 100×50 float tile needs 100 * 50 * 4 = 20000 bytes.
			byte[] tmpStore = new byte[buf.Length * System.Runtime.InteropServices.Marshal.SizeOf<T>()];
			try
			{
				using (var zipper = new DeflateStream(compStream, CompressionMode.Decompress))
				{
					// Read is repeated until the buffer is full or the stream ends. The bytes are then copied into the typed array
					// with BlockCopy, which treats the target as raw memory in row-major order.
					int total = 0, n;
					while (total < tmpStore.Length && (n = zipper.Read(tmpStore, total, tmpStore.Length - total)) > 0)
						total += n;
					Buffer.BlockCopy(tmpStore, 0, buf, 0, tmpStore.Length);

				}
			}
			catch (Exception)
			{
				throw;
			}
		}
		#endregion

		public long CompressedSize(string dsetName)
		{
			long size = 0;
			long[] chunkSize = this.GetChunkSize(dsetName);
			long[] dsetDims = this.GetDatasetDimensions(dsetName);
			long[] chunksInDim = new long[chunkSize.Length];
			// This is the number of chunks along each dimension, rounded up. A length of 1030 with
			// a chunk of 100 gives 11.
			for (int i = 0; i < chunkSize.Length; i++)
				chunksInDim[i] = (long)Math.Ceiling(dsetDims[i] / (double)chunkSize[i]);

			long[] index = new long[chunkSize.Length];
			ulong[] eleIdx = new ulong[chunkSize.Length];
			using(var set = this.OpenDataset(dsetName))
			{
				bool first = true;
				while (true)
				{
					bool atEnd = false;
					// The chunk index is advanced like an odometer: the last dimension moves
					// fastest, and every dimension after the one that stepped is reset to zero.
					// Once every digit is at its maximum, atEnd stops the loop.
					for (int i = index.Length - 1; i >= 0 && !first; i--)
					{
						if (index[i] == chunksInDim[i] - 1)
						{
							if (i == 0)
								atEnd = true;
							continue;
						}
						index[i]++;
						for (int j = i + 1; j < index.Length; j++)
							index[j] = 0;
						break;
					}
					if (atEnd)
						break;
					first = false;

					for (int i = 0; i < index.Length; i++)
						eleIdx[i] = (ulong)(index[i] * chunkSize[i]);

					ulong chunkCompSize = 0;
					H5D.get_chunk_storage_size(set.DatasetId, eleIdx, ref chunkCompSize);
					// The total counts stored bytes only, meaning the size after compression
					// filters.
					size += (long)chunkCompSize;
				}
			}
			return size;
		}
		#region Datatype debugging
		private static Dictionary<CompoundFieldDefinition,Array> DebyteifyObjects(byte[] bytes, H5DataTypeID datatype)
		{
			Dictionary<CompoundFieldDefinition,Array> dict = new Dictionary<CompoundFieldDefinition,Array>();
			CompoundTypeDefinition def = datatype.GetCompoundDataType();
			int byteCt = def.SumSize();
			// Every record has to be a whole compound element. A leftover means the buffer and the
			// type definition disagree.
			if (bytes.Length % byteCt != 0)
				throw new ArgumentException("Incorrect compound buffer size");
			// This is the number of records in the buffer. For example, 120 bytes with 12-byte
			// records gives 10.
			int objCt = (int)Math.Round(bytes.Length / (double)byteCt);
			ASCIIEncoding ascii = new ASCIIEncoding ();
			foreach (var prop in def.Fields)
			{
				Type propType = prop.Type;
				Array vals = null;
				if (propType == typeof(byte))
					vals = new byte[objCt];
				else if (propType == typeof(bool))
					vals = new bool[objCt];
				else if (propType == typeof(short))
					vals = new short[objCt];
				else if (propType == typeof(int))
					vals = new int[objCt];
				else if (propType == typeof(long))
					vals = new long[objCt];
				else if (propType == typeof(float))
					vals = new float[objCt];
				else if (propType == typeof(double))
					vals = new double[objCt];
				else if (propType == typeof(string))
					vals = new string[objCt];
				// A field is found at its own offset within the first record and then at that
				// offset plus a multiple of the record size for each later record.
				int offset = prop.Offset;
				int size = prop.Size;
				for (int i = 0; i < objCt; i++)
				{
					if (propType == typeof(byte))
						((byte[])vals)[i] = bytes[offset];
					else if (propType == typeof(bool))
						((bool[])vals)[i] = BitConverter.ToBoolean(bytes, offset);
					else if (propType == typeof(short))
						((short[])vals)[i] = BitConverter.ToInt16(bytes, offset);
					else if (propType == typeof(int))
						((int[])vals)[i] = BitConverter.ToInt32(bytes, offset);
					else if (propType == typeof(long))
						((long[])vals)[i] = BitConverter.ToInt64(bytes, offset);
					else if (propType == typeof(float))
						((float[])vals)[i] = BitConverter.ToSingle(bytes, offset);
					else if (propType == typeof(double))
						((double[])vals)[i] = BitConverter.ToDouble(bytes, offset);
					else if (propType == typeof(string))
					{
						//Sometimes, the datatypes with id < 8 can't be trimmed!!?!?!?!
						//Can we blame HDFView for this one?
						int i_c = 0;
						// Fixed-length string fields end at the first null byte or at the full
						// field size, whichever comes first.
						for (i_c = 0; i_c < size; i_c++)
						{
							if (bytes[offset+i_c] == 0)
								break;
						}
						((string[])vals)[i] = ascii.GetString(bytes, offset, i_c);
					}
					// The read position moves one whole record forward, keeping the same field
					// offset.
					offset += byteCt;
				}
				dict[prop] = vals;
			}
			return dict;
		}
		#endregion


		protected unsafe void PinPointer<T>(T[] buffer, Action<IntPtr> Execute)
		{
			// Only these element types can be pinned. Any other T, including string, reaches
			// NotImplementedException.
			if (typeof(T) == typeof(byte))
			{
				fixed (byte* ptr = (byte[])(object)buffer)
					Execute((IntPtr)ptr);
			}
			else if (typeof(T) == typeof(bool))
			{
				fixed (bool* ptr = (bool[])(object)buffer)
					Execute((IntPtr)ptr);
			}
			else if (typeof(T) == typeof(float))
			{
				fixed (float* ptr = (float[])(object)buffer)
					Execute((IntPtr)ptr);
			}
			else if (typeof(T) == typeof(double))
			{
				fixed (double* ptr = (double[])(object)buffer)
					Execute((IntPtr)ptr);
			}
			else if (typeof(T) == typeof(int))
			{
				fixed (int* ptr = (int[])(object)buffer)
					Execute((IntPtr)ptr);
			}
			else if (typeof(T) == typeof(long))
			{
				fixed (long* ptr = (long[])(object)buffer)
					Execute((IntPtr)ptr);
			}
			else
				throw new NotImplementedException ();
		}

		private void ParseString <T>(ulong[] buffDims, byte[] byteValues, int strLength, T[] values)
		{
			string[] tValues = (string[])(object)values;
			ParseString (buffDims, byteValues, strLength, tValues);
		}
		private void ParseString<T>(ulong[] size, byte[,] byteValues, int strLength, T[,] values)
		{
			string[,] tValues = (string[,])(object)values;
			ParseString (size, byteValues, strLength, tValues);
		}
		private void ParseString<T>(ulong[] size, byte[,,] byteValues, int strLength, T[,,] values)
		{
			string[,,] tValues = (string[,,])(object)values;
			ParseString (size, byteValues, strLength, tValues);
		}

		private void ParseString(ulong[] buffDims, byte[] byteValues, int strLength, string[] values)
		{
			ASCIIEncoding ascii = new ASCIIEncoding ();
			// String i takes up bytes i * strLength through (i + 1) * strLength - 1 of the buffer,
			// and the text stops at the first null.
			for (int i = 0; i <= Convert.ToInt32 (buffDims [0]) - 1; i++)
			{
				byte[] charsOnly = new byte[strLength];
				int j;
				for (j = 0; j < strLength; j++)
				{
					if (byteValues [i * strLength + j] == 0)
						break;
					charsOnly [j] = byteValues [i * strLength + j];
				}
				values[i] = ascii.GetString (charsOnly, 0, j);
			}
		}

		private void ParseString(ulong[] size, byte[,] byteValues, int strLength, string[,] values)
		{
			ASCIIEncoding ascii = new ASCIIEncoding ();
			for (int i = 0; i < Convert.ToInt32 (size [0]); i++)
			{
				for (int j = 0; j < Convert.ToInt32 (size [1]); j++)
				{

					byte[] charsOnly = new byte[strLength];
					int k;
					for (k = 0; k < strLength; k++)
					{
						// In two dimensions, string j of row i starts at column j * strLength of
						// that byte row.
						if (byteValues [i, j * strLength + k] == 0)
							break;
						charsOnly [k] = byteValues [i, j * strLength + k];
					}
					values [i, j] = ascii.GetString (charsOnly, 0, k);
				}
			}
		}

		private void ParseString(ulong[] size, byte[,,] byteValues, int strLength, string[,,] values)
		{
			ASCIIEncoding ascii = new ASCIIEncoding ();
			for (int i = 0; i < Convert.ToInt32 (size [0]); i++)
			{
				for (int j = 0; j < Convert.ToInt32 (size [1]); j++)
				{
					for (int k = 0; k < Convert.ToInt32 (size [2]); k++)
					{
						byte[] charsOnly = new byte[strLength];
						int l;
						for (l = 0; l < strLength; l++)
						{
							// The third dimension's byte index is scaled by the string length in
							// the same way.
							if (byteValues [i, j, k * strLength + l] == 0)
								break;
							charsOnly [l] = byteValues [i, j, k * strLength + l];
						}
						values [i, j, k] = ascii.GetString (charsOnly, 0, l);
					}
				}
			}
		}

		protected static Type GetAttributeType(long objId, string attrName)
		{
			// "." opens the attribute on objId itself.
			long attId = H5A.open_by_name (objId, CURRENT_LOCATION, attrName);
			long typeId = H5A.get_type (attId);
			long spaceId = H5A.get_space (attId);
			int dims = H5S.get_simple_extent_ndims (spaceId);

			Type t = H5DataTypeID.TypeConvert(typeId, dims);

			// All three native handles are closed before returning, and only the resulting managed
			// Type is kept.
			H5A.close (attId);
			H5T.close (typeId);
			H5S.close (spaceId);
			return t;
		}

		protected ulong[] GetDimensions(long spaceId)
		{
			int rank = H5S.get_simple_extent_ndims (spaceId);
			ulong[] buffDim = new ulong[rank];
			// Passing null for the maximum dimensions skips reading them.
			H5S.get_simple_extent_dims (spaceId, buffDim, null);
			return buffDim;
		}

		protected void RedimIfNecessary<T>(ref T[] values, ulong[] size)
		{
			// This overload only serves one-dimensional shapes. Callers passing a hyperslab shape
			// must reduce it to one dimension first.
			if (size.GetLength (0) != 1)
				throw new Exception ("Requested array is dimensioned incorrectly.");
			// An existing array with the correct length is reused as-is, and its old contents are
			// overwritten by the read.
			if (values == null || values.GetLength (0) != (int)size [0])
				values = new T[Convert.ToInt32(size [0])];
		}
		protected void RedimIfNecessary<T>(ref T[] values, long[] size)
		{
			if (size.Length == 1)
			{
				if (values == null || values.GetLength(0) != (int)size[0])
					values = new T[Convert.ToInt32(size[0])];
			}
			else if (size.Length == 2)
			{
				// A two-dimensional shape is flattened into a one-dimensional buffer of rows ×
				// columns elements, as needed for direct chunk reads into a flat array.
				if (values == null || values.Length != (int)(size[0] * size[1]))
					values = new T[(int)(size[0]*size[1])];
			}
			else
				throw new NotSupportedException();

		}
		protected void RedimIfNecessary<T>(ref T[,] values, ulong[] size)
		{
			if (size.GetLength (0) != 2)
				throw new Exception ("Requested array is dimensioned incorrectly.");
			if (values == null || values.GetLength (0) != (int)size [0] || values.GetLength (1) != (int)size [1])
				values = new T[Convert.ToInt32(size [0]), Convert.ToInt32(size [1])];
		}
		protected void RedimIfNecessary<T>(ref T[,] values, long[] size)
		{
			if (size.GetLength (0) != 2)
				throw new Exception ("Requested array is dimensioned incorrectly.");
			if (values == null || values.GetLength (0) != (int)size [0] || values.GetLength (1) != (int)size [1])
				values = new T[Convert.ToInt32(size [0]), Convert.ToInt32(size [1])];
		}
		protected void RedimIfNecessary<T>(ref T[,,] values, ulong[] size)
		{
			if (size.GetLength (0) != 3)
				throw new Exception ("Requested array is dimensioned incorrectly.");
			if (values == null || values.GetLength (0) != (int)size [0] || values.GetLength (1) != (int)size [1] || values.GetLength (2) != (int)size [2])
				values = new T[Convert.ToInt32(size [0]), Convert.ToInt32(size [1]), Convert.ToInt32(size [2])];
		}
		protected void RedimIfNecessary<T>(ref T[,,] values, long[] size)
		{
			if (size.GetLength (0) != 3)
				throw new Exception ("Requested array is dimensioned incorrectly.");
			if (values == null || values.GetLength (0) != (int)size [0] || values.GetLength (1) != (int)size [1] || values.GetLength (2) != (int)size [2])
				values = new T[Convert.ToInt32(size [0]), Convert.ToInt32(size [1]), Convert.ToInt32(size [2])];
		}

		private ulong[] EnsureFullSize <T>(long spaceId, ref T[] values)
		{
			ulong[] size = new ulong[1];
			// The extent is read into an array of the expected rank. Mismatched ranks are caught
			// earlier by the integrity check when safety checks are on.
			H5S.get_simple_extent_dims (spaceId, size, null);
			this.RedimIfNecessary<T> (ref values, size);
			return size;
		}
		private ulong[] EnsureFullSize <T>(long spaceId, ref T[,] values)
		{
			ulong[] size = new ulong[2];
			H5S.get_simple_extent_dims (spaceId, size, null);
			this.RedimIfNecessary(ref values, size);
			return size;
		}
		private ulong[] EnsureFullSize<T>(long spaceId, ref T[,,] values)
		{
			ulong[] size = new ulong[3];
			H5S.get_simple_extent_dims (spaceId, size, null);
			this.RedimIfNecessary(ref values, size);
			return size;
		}

		/// <summary>
		/// A helper class to provide the caller name
		/// </summary>
		/// <param name="filename"></param>
		/// <param name="objectName"></param>
		protected void EnsureAttributeExists(string objectName, string attributeName, [CallerMemberName] string functionName = "")
		{
			if (!ObjectExists(objectName))
				throw new ObjectNotFoundException(objectName, functionName);
			if (!ExistsAsAttribute (objectName, attributeName))
				throw new AttributeNotFoundException (objectName, attributeName, functionName);
		}

		protected void EnsureDatasetExists(string objectName, [CallerMemberName] string functionName = "")
		{
			if (!ExistsAsDataset (objectName))
				throw new ObjectNotFoundException(objectName, functionName);
		}

		protected void EnsureGroupExists(string objectName, [CallerMemberName] string functionName = "")
		{
			// The root group is treated as always existing, since the prefix walk in ObjectExists
			// has no parts to check for "/".
			if (objectName == H5Reader.Root)
				return;
			if (!ExistsAsGroup(objectName))
				throw new ObjectNotFoundException(objectName, functionName);
		}

		protected void EnsureObjectExists(string objectName, [CallerMemberName] string functionName = "")
		{
			if (objectName == H5Reader.Root)
				return;
			if (!ObjectExists (objectName))
				throw new ObjectNotFoundException(objectName, functionName);
		}

		class ObjectNotFoundException : Exception
		{
			public ObjectNotFoundException(string objectName, [CallerMemberName] string callerName = "") : base("ERROR: " + objectName + " not found in " + callerName)
			{
			}
		}

		class AttributeNotFoundException : Exception
		{
			public AttributeNotFoundException(string objectName, string attributeName, [CallerMemberName] string callerName = "") : base("ERROR: Attribute '" + attributeName + "' not found on group/dataset '" + objectName + "' in " + callerName)
			{
			}
		}

		class IncorrectDimensionException : Exception
		{
			public IncorrectDimensionException(string objectName, int dimensionsExpected, [CallerMemberName] string callerName = "") 
				: base("ERROR: Incorrect Dimensions in " + objectName + "." + callerName + " (Expected " + dimensionsExpected.ToString() + ")")
			{
			}
		}

		class IncorrectTypeException : Exception
		{
			public IncorrectTypeException(string objectName, Type typeExpected, [CallerMemberName] string callerName = "") 
				: base("ERROR: Incorrect Type in " + objectName + "." + callerName + " (Expected " + typeExpected.Name + ")")
			{
			}
		}


		protected static void StripEmpty(ref string[] newStrings)
		{
			string[] oldStrings = newStrings;
			int realLen = 0;
			string[] safeArr = new string[oldStrings.Length+1];
            // The scratch array has the same length as the input plus one, which is enough even
            // when no entries are empty.
            for (int i = 0; i <= oldStrings.Length - 1; i++)
            {
                if (!string.IsNullOrEmpty(oldStrings[i]))
                {
                    safeArr[realLen] = oldStrings[i];
                    realLen++;
                }
            }
            // The array is replaced only when its length changes. Otherwise the non-empty entries
            // are copied back into it in place.
            if (newStrings == null || newStrings.Length != realLen)
                newStrings = new string[realLen];
            Array.Copy(safeArr, newStrings, realLen);
		}


		#region Writing

		public void CopyTo(H5Writer writer, string sourceObject, string destinationObject)
		{
			/*
			 * void H5Ocopy(
			 *  hid_t srcLoc,
			 *  String srcPath,
			 *  hid_t dstLoc,
			 *  String dstPath,
			 *  hid_t copyPlistID,
			 *  hid_t lcplID,
			 *  int dump_options
			 */
			if ((_log &Log.RecordOperation) > 0)
				this.LogOperation(sourceObject);
			// HDF5's object copy fails when the destination name already exists, so an existing
			// group or dataset is deleted first.
			if (writer.ExistsAsGroup(destinationObject) || writer.ExistsAsDataset(destinationObject))
				writer.Delete(destinationObject);

			// The copy is made inside the HDF5 library from this file into the writer's file.
			H5O.copy(this.FileId, sourceObject, writer.FileId, destinationObject);
		}

		public void CopyAttributesTo(H5Writer writer, string sourceObject, string destinationObject)
		{
			if ((_log &Log.RecordOperation) > 0)
				this.LogOperation(sourceObject);

			foreach (var kvp in this.GetAttributeNamesAndTypes(sourceObject))
			{
				string name = kvp.Key;
				// Attributes whose type cannot be mapped are skipped rather than copied.
				if (kvp.Value == null)
					continue;
				Type type = kvp.Value;
				int nDims = 0;
				if (type.IsArray)
				{
					nDims = type.GetArrayRank();
					type = type.GetElementType();
				}
				if (type == typeof(string))
					Transfer<string>(this, writer, sourceObject, destinationObject, name, nDims);
				else if (type == typeof(int))
					Transfer<int>(this, writer, sourceObject, destinationObject, name, nDims);
				else if (type == typeof(long))
					Transfer<long>(this, writer, sourceObject, destinationObject, name, nDims);
				else if (type == typeof(float))
					Transfer<float>(this, writer, sourceObject, destinationObject, name, nDims);
				else if (type == typeof(double))
					Transfer<double>(this, writer, sourceObject, destinationObject, name, nDims);
				else
					throw new NotImplementedException();
			}
		}

		protected static void Transfer<T>(H5Reader h5r, H5Writer h5w, string fromObject, string toObject, string name, int nDims)
		{
			// The rank chooses between a scalar, 1D, 2D or 3D read and the matching write.
			if (nDims == 0)
			{
				T tmpVal = default(T);
				h5r.ReadAttributeScalar<T>(fromObject, name, ref tmpVal);
				h5w.WriteAttribute(toObject, name, tmpVal);
			}
			else if (nDims == 1)
			{
				T[] values = null;
				h5r.ReadAttribute<T>(fromObject, name, ref values);
				h5w.WriteAttribute(toObject, name, values);
			}
			else if (nDims == 2)
			{
				T[,] values = null;
				h5r.ReadAttribute<T>(fromObject, name, ref values);
				h5w.WriteAttribute(toObject, name, values);
			}
			else if(nDims == 3)
			{
				T[,,] values = null;
				h5r.ReadAttribute<T>(fromObject, name, ref values);
				h5w.WriteAttribute<T[,,]>(toObject, name, values);
			}
			else
				throw new NotImplementedException();
		}

		public void TransposeToColumnChunking<T>(string sourceDataset, H5Writer writer, string destDataset, int destChunkWidth, ProgressReporter prog = null) where T : struct
		{
			if (!this.ExistsAsDataset(sourceDataset))
				throw new H5Reader.ObjectNotFoundException(sourceDataset, "TransposeToColumnChunking");
			if (prog == null)
				prog = ProgressReporter.None();

			var progressLock = new object();
			//Must keep memory blocking below this size!

			int memoryBlockingSize;
			// The memory limit is halved in 32-bit processes, which have far less address space.
			if (Environment.Is64BitProcess)
				memoryBlockingSize = 10 * 1024 * 1024;
			else
				memoryBlockingSize = 5 * 1024 * 1024;

			ParallelOptions options = new ParallelOptions();
			// The parallelism allowed here is well beyond the core count. Each worker allocates
			// its own three buffers through ThreadLocal, so memory use grows with the number of
			// threads that actually run.
			options.MaxDegreeOfParallelism = Environment.ProcessorCount * 8;

			//Sizes
			int sizeOfT = Marshal.SizeOf<T>();

			//Dataset parameters
			long[] srcDims = this.GetDatasetDimensions(sourceDataset);
			int srcHeight = (int)srcDims[0];
			int srcWidth = (int)srcDims[1];

			//source chunking
			long[] srcChunkSize = this.GetChunkSize(sourceDataset);
			int srcChunkHeight = (int)srcChunkSize[0];
			int srcChunkWidth = (int)srcChunkSize[1];
			int srcChunksTall = (int)Math.Ceiling(srcHeight / (double)srcChunkHeight);
			int srcChunksWide = (int)Math.Ceiling(srcWidth / (double)srcChunkWidth);

			// The first pass copies each source chunk as one contiguous block into a full-width
			// band. That only works when chunks span the whole row.
			if (srcChunkWidth != srcWidth)
				throw new Exception("Error - source chunks must be the entire dataset width at this time.");

			//destination chunking
			int destChunkHeight = srcHeight;
			if (destChunkWidth < 0)
				destChunkWidth = H5Reader.ColumnChunkSize(srcHeight, srcWidth, 1024 * 1024, sizeOfT);
			long[] destChunkSize = new long[] { destChunkHeight, destChunkWidth };
			int destChunksTall = (int)Math.Ceiling(srcHeight / (double)destChunkHeight);
			int destChunksWide = (int)Math.Ceiling(srcWidth / (double)destChunkWidth);

			prog.ReportProgress(0);

			//If the whole array will fit in this size we want to short circut the tile stuff.
			if (srcHeight * (long)srcWidth * sizeOfT <= memoryBlockingSize)
			{
				//Yeah we allocate a whole array, but the point is we will read each value only once.
				T[,] srcBuffer = null;
				this.ReadDataset(sourceDataset, ref srcBuffer);
				writer.Create2dExtendibleDataset<T>(destDataset, destChunkHeight, destChunkWidth);
				writer.AddColumns(destDataset, srcBuffer);
				prog.ReportProgress(100);
				return;
			}
			// These are starting sizes chosen so that one full-width band, or one full-height
			// strip, stays within memoryBlockingSize. With 10 MiB, 4-byte values and a width of
			// 1000, a band is ceil(10485760 / 4000) = 2622 rows tall.
			int tmpChunkHeight = (int)Math.Ceiling((double)memoryBlockingSize / (sizeOfT * srcWidth));
			int tmpChunkWidth = (int)Math.Ceiling((double)memoryBlockingSize / (sizeOfT * srcHeight));
			//We have to shift these over to meet the dest chunk sizing requirements
			int srcChunksPerTempChunk = (int)Math.Ceiling(tmpChunkHeight /  (double)srcChunkHeight);
			int destChunksPerTempChunk = (int)Math.Ceiling(tmpChunkWidth / (double)destChunkWidth);
			//We have to recalculate the source + dest temporary chunk sizes
			tmpChunkHeight = srcChunkHeight * srcChunksPerTempChunk;
			tmpChunkWidth = destChunkWidth * destChunksPerTempChunk;
			// The temporary grid is built from these rounded sizes. Its total extent can therefore
			// be larger than the source, and the extra cells are padding.
			int tmpChunksTall = (int)Math.Ceiling(srcHeight / (double)tmpChunkHeight);
			int tmpChunksWide = (int)Math.Ceiling(srcWidth / (double)tmpChunkWidth);

			// Intermediate chunks go to a uniquely named temporary HDF5 file, which the finally
			// block deletes.
			string tempPath = Path.Combine(Path.GetTempPath(), "HDF_TEMP", Path.GetRandomFileName()) + ".h5";
			string tempPath2 = "/TEMP";

			//Initial chunking step

			try
			{
				using (var tempWriter = new H5Writer(tempPath))
				{

					// These are the padded extents of the temporary dataset, a whole number of
					// temporary chunks in each direction.
					long tmpWidth = tmpChunkWidth * tmpChunksWide;
					long tmpHeight = tmpChunkHeight * tmpChunksTall;
					long[] oldDims = new long[] { tmpHeight, tmpWidth };
					using (var readDset = this.OpenDataset(sourceDataset))
					{
						var tlReadBuffer = new ThreadLocal<T[,]>(() => new T[srcChunkHeight, srcChunkWidth]);
						// Each transfer band holds one temporary chunk height of complete source
						// rows.
						var tlTransferBlockBuffer = new ThreadLocal<T[,]>(() => new T[tmpChunkHeight, srcWidth]);
						var tlWriteBuffer = new ThreadLocal<T[,]>(() => new T[tmpChunkHeight, tmpChunkWidth]);

						tempWriter.Create2dExtendibleDataset<T>(tempPath2, tmpChunkHeight, tmpChunkWidth);
						using (var writeDset = tempWriter.OpenDataset(tempPath2))
						{

							// The temporary dataset is extended to its padded size before any
							// parallel write, so every chunk written directly already lies inside
							// the extent.
							tempWriter.SetExtent(writeDset, oldDims);
							int transferBlocksTall = tmpChunksTall;
							int transferBlocksCompleted = 0;
							Parallel.For(0, transferBlocksTall, options, blockIdx => {

								var readBuffer = tlReadBuffer.Value;
								var transferBlockBuffer = tlTransferBlockBuffer.Value;
								var writeBuffer = tlWriteBuffer.Value;


								// This is the first source chunk row that falls inside this
								// temporary block. With tmpChunkHeight 200 and srcChunkHeight 50,
								// block 3 starts at source chunk 3 * 200 / 50 = 12.
								int blockSrcChunksLeading = blockIdx * tmpChunkHeight / srcChunkHeight;
								// The end is clamped to the number of source chunks, so the last
								// block may cover fewer source chunks than srcChunksPerTempChunk.
								int blockSrcChunksTrailing = Math.Min(blockSrcChunksLeading + srcChunksPerTempChunk, srcChunksTall);
								int[] chunkIdx = new int[2];
								// Because source chunks span the full dataset width, each chunk is
								// a contiguous run of chunkBufferLength bytes in the transfer
								// block. Chunk localI is therefore placed at localI times that
								// length.
								int chunkBufferLength = readBuffer.Length * sizeOfT;
								for (int i = blockSrcChunksLeading; i < blockSrcChunksTrailing; i++)
								{
									int localI = i - blockSrcChunksLeading;
									chunkIdx[0] = i;
									this.ReadChunkDirect<T>(readDset, chunkIdx, ref readBuffer);
									//now we have to rearrange the elements into our transferBlockBuffer
									if (i == srcChunksTall - 1)
									{
										// The last source chunk row extends past the dataset
										// height. Only its real rows are copied. Example: height
										// 1030 with chunk height 100 gives 11 chunks, so 1100 -
										// 1030 = 70 padding rows, and 30 rows are copied.
										int paddingRows = srcChunkHeight * srcChunksTall - srcHeight;
										Buffer.BlockCopy(readBuffer, 0, transferBlockBuffer, chunkBufferLength *localI, srcWidth * (srcChunkHeight - paddingRows) * sizeOfT);
									}
									else
									{
										Buffer.BlockCopy(readBuffer, 0, transferBlockBuffer, chunkBufferLength * localI, chunkBufferLength);
									}
								}
								//ok, now the transfer block buffer is getting chunked up into small pieces to store via the tempWriter.
								int[] chunkedBlockIndex = new int[2];
								chunkedBlockIndex[0] = blockIdx;
								for(int i=0; i<tmpChunksWide; i++)
								{
									//OK, pseudocode, we have to copy the [blockIdx][i] chunk from our transferBlockBuffer to the writeBuffer
									//then we have to flush the writeBuffer to the h5 file.
									//[0][0] -> [i * tmpChunkWidth][j * tmpChunkHeight] - [(i + 1)*tmpChunkWidth][(j + 1) * tmpChunkHeight]

									int copyStartWidth = i * tmpChunkWidth; //0 on 1st iter, etc
									int copyStride = tmpChunkWidth * sizeOfT;
									// In the last temporary column, only the real columns are
									// copied. The remainder of writeBuffer keeps whatever values
									// it held before.
									if (i == tmpChunksWide - 1)
										copyStride -= (int)((tmpWidth - srcWidth) * sizeOfT);

									for (int j = 0; j < tmpChunkHeight; j++)
									{
										// Each row of the temporary chunk is copied on its own,
										// because inside the full-width transfer block a row's
										// slice begins at j * srcWidth plus the column offset.
										Buffer.BlockCopy(transferBlockBuffer, (j * srcWidth + copyStartWidth) * sizeOfT, writeBuffer, j * tmpChunkWidth * sizeOfT, copyStride);
									}
									chunkedBlockIndex[1] = i;
									// The thread-safe direct write is used because many
									// Parallel.For bodies write chunks into the same dataset at
									// once.
									tempWriter.WriteChunkDirect_Threadsafe<T>(writeDset, chunkedBlockIndex, writeBuffer);
								}




								lock (progressLock)
								{
									// The first pass reports progress from 0 to 50 and the second
									// from 50 to 100. The lock keeps the counter increment and the
									// report in step across threads.
									float percent = ++transferBlocksCompleted / (float)transferBlocksTall;
									int progressAmount = Math.Min(50, (int)(Math.Round(50f * percent)));
									prog.ReportProgress(progressAmount);
								}
							});
						}

					}

					//moving on
					using (var readDset = tempWriter.OpenDataset(tempPath2))
					{
						// In the second pass, the temporary file is read column strip by column
						// strip, and each strip is reassembled at full source height.
						var tlReadBuffer = new ThreadLocal<T[,]>(() => new T[tmpChunkHeight, tmpChunkWidth]);
						var tlTransferBlockBuffer = new ThreadLocal<T[,]>(() => new T[srcHeight, tmpChunkWidth]);
						var tlWriteBuffer = new ThreadLocal<T[,]>(() => new T[destChunkHeight, destChunkWidth]);
						writer.Create2dExtendibleDataset<T>(destDataset, destChunkHeight, destChunkWidth);
						int transferBlocksCompleted = 0;
						using (var writeDset = writer.OpenDataset(destDataset))
						{


							int transferBlocksWide = tmpChunksWide;
							// The destination's extent is set to the real source size before any
							// chunk writes, so chunks are written inside that extent and padding
							// stays outside it.
							writer.SetExtent(writeDset, srcDims);
							Parallel.For(0, transferBlocksWide, options, blockIdx => {
								var readBuffer = tlReadBuffer.Value;
								var transferBlockBuffer = tlTransferBlockBuffer.Value;
								var writeBuffer = tlWriteBuffer.Value;

								int chunkBufferLength = readBuffer.Length * sizeOfT;
								for (int i = 0; i < tmpChunksTall; i++)
								{
									int[] chunkIndex = new int[2];
									chunkIndex[0] = i;
									chunkIndex[1] = blockIdx;
									tempWriter.ReadChunkDirect<T>(readDset, chunkIndex, ref readBuffer);

									int offsetRows = i * tmpChunkHeight;
									int numRows = tmpChunkHeight;
									if (i == tmpChunksTall - 1)
										numRows = tmpChunkHeight -  (int)(tmpHeight - srcHeight);
									for (int j = 0; j < numRows; j++)
									{
										Buffer.BlockCopy(readBuffer, j * tmpChunkWidth * sizeOfT, transferBlockBuffer, (offsetRows + j) * tmpChunkWidth * sizeOfT, tmpChunkWidth * sizeOfT);
									}
								}
								//Now our transferBlockBuffer is [srcHeight,tmpChunkWidth], and we have to use kind of the opposite strategy from src->tmp
								//Here we have to break up the block into small sections, and because of our padding factor we sometimes have to sparsely fill
								//chunk dimensions where data rows/columns don't quite land on the chunk boundaries.

								int[] chunkedBlockIndex = new int[2];
								// This is the first destination chunk column covered by this
								// strip. With 4 destination chunks per temporary chunk, strip 2
								// starts at destination chunk 8, which is element column 8 *
								// destChunkWidth.
								int blockStart = blockIdx * destChunksPerTempChunk; //starting chunk offset
								int blockWidth = blockStart * destChunkWidth; //starting element offset
								for (int i = 0; i < destChunksPerTempChunk; i++)
								{
									chunkedBlockIndex[1] = blockStart + i;
									// Strips made of whole destination chunks can run past the
									// last real destination chunk, so the loop stops at
									// destChunksWide.
									if (chunkedBlockIndex[1] == destChunksWide)
										break;

									int copyStartWidth = i * destChunkWidth;
									int copyStopWidth = (i + 1) * destChunkWidth;
									int copyStopWidthOffset = blockWidth + copyStopWidth;
									int copyStride = copyStopWidth;
									// If this destination chunk reaches past the source width,
									// copying stops at the last real column. Example: srcWidth
									// 1000, chunk width 64, blockWidth 896, i = 1 gives a stop at
									// 1024, so copyStride drops to 104 and 40 columns are
									// zero-filled.
									if (copyStopWidthOffset > srcWidth)
										copyStride -= copyStopWidthOffset - srcWidth;
									for (int j = 0; j < destChunkHeight; j++)
									{
										for (int k = copyStartWidth; k < copyStride; k++)
											writeBuffer[j, k - copyStartWidth] = transferBlockBuffer[j, k];
										// The zero fill is needed because writeBuffer is reused
										// per thread and would otherwise carry values from the
										// previous chunk.
										if (copyStride < copyStopWidth)
										{
											//In this situation, we have to perform extra work - because the requested length less than the chunk length
											//Zero out the values we don't fill
											for (int k = copyStride; k < copyStopWidth; k++)
												writeBuffer[j, k - copyStartWidth] = default(T);
										}
									}
									//Write everything to disk.
									writer.WriteChunkDirect_Threadsafe<T>(writeDset, chunkedBlockIndex, writeBuffer);
								}
								lock (progressLock)
								{
									float percent = ++transferBlocksCompleted / (float)transferBlocksWide;
									int progressAmount = Math.Min(100, 50 + (int)(Math.Round(50f * percent)));
									prog.ReportProgress(progressAmount);
								}
							});
						}
					}
				}
			}
			catch
			{
				throw;
			}
			finally
			{
				// The temporary file is removed whether the transpose succeeds or fails.
				if (Paths.FileExistsLong(tempPath))
					File.Delete(tempPath);
			}
		}
		#endregion

		#region testing

		/// <summary>
		/// Recursive debugging call , reads and compares every dataset between the 2 files
		/// </summary>
		/// <param name="fileName"></param>
		public static void TestDifferences(string f1, string f2)
		{
			using (H5Reader h5r1 = new H5Reader(f1))
			using (H5Reader h5r2 = new H5Reader(f2))
			{
				RecursiveCheckFolder(H5Reader.Root, h5r1, h5r2);
			}
		}

		private static void RecursiveCheckFolder(string folder, H5Reader h5r1, H5Reader h5r2)
		{
			List<string> names = h5r1.GetGroupNames(folder);
			foreach (string curName in names)
			{
				// Group paths are built by appending a separator, so paths below the root start
				// with a doubled separator, which HDF5 path lookup accepts.
				string curFolder = folder + H5Reader.PathSeparator + curName;
				RecursiveCheckFolder(curFolder, h5r1, h5r2);
				CheckSubDsets(curFolder, h5r1, h5r2);
			}
		}

		private static void CheckSubDsets(string folder, H5Reader h5r1, H5Reader h5r2)
		{
			List<string> names = h5r1.GetDatasetNames(folder);
			foreach (string name in names)
			{
				string curName = folder + H5Reader.PathSeparator + name;
				if (!h5r2.ExistsAsDataset(curName))
					throw new Exception("it should exist!");
				if (h5r1.GetDatasetType(curName) == typeof(float) && h5r1.GetDatasetNDims(curName) == 1)
				{
					float[] val1 = null;
					float[] val2 = null;
					h5r1.ReadDataset(curName, ref val1);
					h5r2.ReadDataset(curName, ref val2);
					for (int i = 0; i <= val1.GetLength(0) - 1; i++)
					{
						if (val1[i] != val2[i])
						{
							// Two NaN values count as equal, since NaN never compares equal to
							// itself.
							if (!float.IsNaN(val1[i]) || !float.IsNaN(val2[i]))
								throw new Exception("err");
						}
					}
				}
				else if (h5r1.GetDatasetType(curName) == typeof(float) && h5r1.GetDatasetNDims(curName) == 2)
				{
					float[,] val1 = null;
					float[,] val2 = null;
					h5r1.ReadDataset(curName, ref val1);
					h5r2.ReadDataset(curName, ref val2);
					for (int i = 0; i <= val1.GetLength(0) - 1; i++)
					{
						for (int j = 0; j <= val1.GetLength(1) - 1; j++)
						{
							if (val1[i, j] != val2[i, j])
								throw new Exception("err");
						}
					}
				}
				else if (h5r1.GetDatasetType(curName) == typeof(double) && h5r1.GetDatasetNDims(curName) == 1)
				{
					double[] val1 = null;
					double[] val2 = null;
					h5r1.ReadDataset(curName, ref val1);
					h5r2.ReadDataset(curName, ref val2);
					for (int i = 0; i <= val1.GetLength(0) - 1; i++)
					{
						if (val1[i] != val2[i])
						{
							throw new Exception("err");
						}
					}
				}
				else if (h5r1.GetDatasetType(curName) == typeof(double) && h5r1.GetDatasetNDims(curName) == 2)
				{
					double[,] val1 = null;
					double[,] val2 = null;
					h5r1.ReadDataset(curName, ref val1);
					h5r2.ReadDataset(curName, ref val2);
					for (int i = 0; i <= val1.GetLength(0) - 1; i++)
					{
						for (int j = 0; j <= val1.GetLength(1) - 1; j++)
						{
							if (val1[i, j] != val2[i, j])
								throw new Exception("err");
						}
					}
				}

				else if (h5r1.GetDatasetType(curName) == typeof(int) && h5r1.GetDatasetNDims(curName) == 1)
				{
					int[] val1 = null;
					int[] val2 = null;
					h5r1.ReadDataset(curName, ref val1);
					h5r2.ReadDataset(curName, ref val2);
					for (int i = 0; i <= val1.GetLength(0) - 1; i++)
					{
						if (val1[i] != val2[i])
						{
							throw new Exception("err");
						}
					}
				}
				else if (h5r1.GetDatasetType(curName) == typeof(int) && h5r1.GetDatasetNDims(curName) == 2)
				{
					int[,] val1 = null;
					int[,] val2 = null;
					h5r1.ReadDataset(curName, ref val1);
					h5r2.ReadDataset(curName, ref val2);
					for (int i = 0; i <= val1.GetLength(0) - 1; i++)
					{
						for (int j = 0; j <= val1.GetLength(1) - 1; j++)
						{
							if (val1[i, j] != val2[i, j])
								throw new Exception("err");
						}
					}
				}
			}
		}

		public string DebugDisplay(bool includeAttrs = true)
		{
			StringBuilder sb = new StringBuilder();
			void DisplayAttrs(string prefix, string dsOrGroup)
			{
				var attrs = this.ReadAllAttributes(dsOrGroup);
				foreach (var attr in attrs)
				{
					sb.AppendLine(prefix+ "  :: " + attr.Key + " -> " + attr.Value.ToString());
				}
			}
			void DebugDisplayRecurse(string grp, string prefix)
			{
				var grpNames = this.GetGroupNames(grp);
				var fqGrpNames = this.GetFullyQualifiedGroupNames(grp);
				var subNames = this.GetDatasetNames(grp);
				var fqSubNames = this.GetFullyQualifiedDatasetNames(grp);

				for(int i=0; i<subNames.Count;i++)
				{
					var ds = fqSubNames[i];
					var dims = GetDatasetDimensions(ds);
					var type = this.GetDatasetType(ds);
					// Dimensions are shown in square brackets after the type name, for example
					// Single[100,20].
					sb.AppendLine(prefix + "-- " + subNames[i] + "  (" + type.Name + string.Join(",", dims).InSquareBrackets() + ")");
					if (includeAttrs)
						DisplayAttrs(prefix, fqSubNames[i]);
				}
				for(int i=0; i<grpNames.Count;i++)
				{
					sb.AppendLine(prefix + "> " + grpNames[i]);
					if (includeAttrs)
						DisplayAttrs(prefix, fqGrpNames[i]);
					// Nested groups are indented by two more spaces at each level.
					DebugDisplayRecurse(fqGrpNames[i], prefix + "  ");
				}
			}
			sb.AppendLine(this.Filename);
			sb.AppendLine("-----------------");
			DebugDisplayRecurse("/", "  ");
			return sb.ToString();
		}
		#endregion
	}
}
