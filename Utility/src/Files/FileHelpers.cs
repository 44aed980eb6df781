/*
 * Static file-system helpers for hashing a directory tree or a single file, opening, copying and
 * deleting files with retries, converting between relative and absolute paths, and formatting byte
 * counts. TryCopy and IsFileWritable build on TryDelete's retry loop. File existence checks go
 * through Paths.FileExistsLong, so paths past the Windows length limit are still handled.
 */
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Utility.Extensions;
using Utility.Hashing;

namespace Utility.Files {
	public static class FileHelpers {
		/// <summary>
		/// Feeds the bytes of every file matching the pattern, in all subdirectories, into one Hash
		/// in the order Directory.GetFiles returns them, then returns its string form; throws
		/// ArgumentException if the directory does not exist.
		/// </summary>
		public static string DirectoryHash(string directory, string fileSearchPattern) {
			if (!Directory.Exists(directory)) throw new ArgumentException();

			string[] filenames = Directory.GetFiles(directory, fileSearchPattern, SearchOption.AllDirectories);
			Hash hash = new Hash();
			foreach(string filename in filenames) {
				byte[] bytes = File.ReadAllBytes(filename);
				hash.Add(bytes);
			}
			return hash.HashString();
		}

		/// <summary>
		/// Returns an empty string rather than throwing when the file is missing; otherwise returns
		/// the 16-byte MD5 digest as 32 lowercase hex characters.
		/// </summary>
		public static string ComputeFileHash(string filename) {
			if (Paths.FileExistsLong(filename) == false) {
				return string.Empty;
			}

			byte[] hash;

			using (MD5 md5 = MD5.Create()) {
				using (FileStream stream = File.OpenRead(filename)) {
					hash = md5.ComputeHash(stream);
				}
			}

			return ByteArrayToHexString(hash);
		}
		public static async Task<string> ComputeFileHashAsync(string filename) {
			if (Paths.FileExistsLong(filename) == false) {
				return string.Empty;
			}

			byte[] hash;

			using (MD5 md5 = MD5.Create()) {
				using (FileStream stream = File.OpenRead(filename)) {
					hash = md5.ComputeHash(stream);
				}
			}

			return ByteArrayToHexString(hash);
		}

		private static string ByteArrayToHexString(byte[] ba) {
			StringBuilder hex = new StringBuilder(ba.Length * 2);
			foreach (byte b in ba) {
				hex.AppendFormat("{0:x2}", b);
			}
			return hex.ToString();
		}

		/// <summary>
		/// Retries opening up to num times, sleeping sleepBetweenTries ms (negative treated as 0)
		/// after each IOException such as a sharing violation; other exceptions propagate. Returns
		/// null when every attempt fails, so callers must check.
		/// </summary>
		public static FileStream WaitForFile(string fullPath, FileMode mode, FileAccess access, FileShare share, int num = 20, int sleepBetweenTries = 50) {
			for (var numTries = 0; numTries < num; numTries++) {
				FileStream fs = null;
				try {
					fs = new FileStream(fullPath, mode, access, share);
					return fs;
				}
				catch (IOException) {
					if (fs != null) {
						fs.Dispose();
					}
					Thread.Sleep(System.Math.Max(0, sleepBetweenTries));
				}
			}

			return null;
		}

		public static bool IsFileWritable(string filename) {
			try {
				bool existsBefore = Paths.FileExistsLong(filename);
				// Append mode creates a missing file, so a file that did not exist before is
				// deleted again to leave the disk as found.
				using (FileStream fs = new FileStream(filename, FileMode.Append, FileAccess.Write, FileShare.None)) { }
				if (existsBefore == false) {
					TryDelete(filename, 1000);
				}
				return true;
			}
			catch {
				return false;
			}
		}

		public static bool TryCopy(string baseFilename, string destFilename) {
			try {
				if (Paths.FileExistsLong(baseFilename) == false) {
					return false;
				}

				// File.Delete does not throw for a missing file, so this succeeds when the
				// destination is absent and fails only if an existing one stays locked; File.Copy
				// then runs without overwrite.
				bool success = TryDelete(destFilename, 1000);
				if (success) {
					File.Copy(baseFilename, destFilename);
					return true;
				}
				return false;
			}
			catch {
				return false;
			}
		}

		public static bool TryDelete(string fullPath, int timeoutMS = 1000) {
			if (timeoutMS <= 0) {
				timeoutMS = 1;
			}
			// Number of 50 ms attempts covering the timeout, e.g. 1000 ms gives 20 tries and 120
			// ms gives 3.
			int num = (int)System.Math.Ceiling(timeoutMS / 50.0);
			for (int i = 0; i < num; i++) {
				try {
					File.Delete(fullPath);
					return true;
				}
				catch {
					Thread.Sleep(50);
				}
			}
			return false;
		}

		public static string MakeRelative(string relativeToDirectory, string targetPath) {
			if (Path.IsPathRooted(targetPath) == false) {
				throw new ArgumentException($"{targetPath.InDoubleQuotes()} is not rooted.");
			}

			// The trailing separator makes Uri treat the base as a directory; without it the last
			// segment would be dropped as if it were a file name.
			if (!string.IsNullOrEmpty(relativeToDirectory) && (!relativeToDirectory.EndsWith("/")) && (!relativeToDirectory.EndsWith("\\"))) {
				relativeToDirectory += Path.DirectorySeparatorChar;
			}

			if (string.IsNullOrEmpty(targetPath)) throw new ArgumentNullException("targetPath");

			//if the directory to relate to is null or empty a relative path cannot be returned, so return the actual target path
			if (string.IsNullOrEmpty(relativeToDirectory)) return targetPath;

			var baseUri = new Uri(relativeToDirectory);
			var targetUri = new Uri(targetPath);

			if (baseUri.Scheme != targetUri.Scheme) return targetPath;

			// E.g. base C:\a\b\ and target C:\a\c\f.txt give ../c/f.txt, which is unescaped (so
			// %20 becomes a space) and, for file URIs, switched to the platform separator.
			var relativeUri = baseUri.MakeRelativeUri(targetUri);
			string relativePath = Uri.UnescapeDataString(relativeUri.ToString());

			if (targetUri.Scheme.Equals("file", StringComparison.InvariantCultureIgnoreCase)) {
				relativePath = relativePath.Replace(Path.AltDirectorySeparatorChar, Path.DirectorySeparatorChar);
			}

			return relativePath;
		}

		public static string MakeRelative(string relativeToDirectory, string targetPath, out bool isRelative) {
			var result = MakeRelative(relativeToDirectory, targetPath);
			isRelative = !IsFullyQualified(result);
			return result;
		}

		public static string MakeAbsolute(string baseDirectory, string relativePath) {
			if (relativePath.Length >= 2 && relativePath[1] == ':')
				throw new ArgumentException("relativePath cannot be fully qualified.");

			return Path.GetFullPath(Path.Combine(baseDirectory, relativePath));
		}

		/// <summary>
		/// Only drive-letter paths such as C:\x or C:/x count; C:x, UNC and slash-rooted paths
		/// return false.
		/// </summary>
		public static bool IsFullyQualified(string path) {
			if (path.Length > 2 && path[1] == ':' && (path[2] == Path.DirectorySeparatorChar || path[2] == Path.AltDirectorySeparatorChar))
				return true;

			return false;
		}

		/// <summary>
		/// Counts the leading directory segments shared with baseFilename's directory. E.g. base
		/// C:\a\b\x.txt and file C:\a\c\f.txt share C: and a, so one .. is added, then c and f.txt,
		/// giving ..\c\f.txt. The same directory gives .\f.txt, and no shared first segment returns
		/// filename unchanged.
		/// </summary>
		public static string MakeRelativeOLD(string filename, string baseFilename) {
			if (string.IsNullOrEmpty(filename)) {
				return "";
			}

			string outString = "";
			string baseDirectory = Path.GetDirectoryName(baseFilename);
			string fileDirectory = Path.GetDirectoryName(filename);

			if (baseDirectory == fileDirectory) {
				outString = Path.Combine(".", Path.GetFileName(filename));
			}
			else {
				string[] filesplit = fileDirectory.Split(Path.DirectorySeparatorChar);
				string[] basesplit = (baseDirectory).Split(Path.DirectorySeparatorChar);
				int similar = -1;
				for (int i = 0; i < basesplit.Length; i++) {
					if (i <= filesplit.Length - 1 && basesplit[i].RoughlyEquals(filesplit[i])) {
						similar = i;
						continue;
					}
					break;
				}

				if (similar < 0) {
					outString = filename;
				}
				else {
					if (similar == (basesplit.Count()) - 1) {//if current directory
						outString = ".";
					}
					else {
						for (int i = similar + 1; i < basesplit.Length; i++) {
							outString = Path.Combine(outString, "..");
						}
					}

					for (int i = similar + 1; i < filesplit.Length; i++) {
						outString = Path.Combine(outString, filesplit[i]);
					}

					outString = Path.Combine(outString, Path.GetFileName(filename));
				}
			}
			return outString;
		}

		/// <summary>
		/// A bare name is placed in baseFilename's directory, a leading . appends the rest to it,
		/// and leading .. segments drop that many trailing base segments. E.g. base C:\a\b\x.txt
		/// and ..\c\f.txt give C:\a\c\f.txt; anything else is returned as is.
		/// </summary>
		public static string MakeAbsoluteOLD(string filename, string baseFilename) {
			if (string.IsNullOrEmpty(filename)) {
				return "";
			}

			string outString;
			string baseDirectory = Path.GetDirectoryName(baseFilename);
			string[] basesplit = (baseDirectory).Split(Path.DirectorySeparatorChar);
			string[] filesplit = filename.Split(Path.DirectorySeparatorChar);

			if (filesplit.Length == 1) {//if it's just a filename
				outString = baseDirectory + Path.DirectorySeparatorChar + filename;
			}
			else if (filesplit[0] == ".") {//then it's a child of baseDirectory
				outString = baseDirectory;
				for (int i = 1; i < filesplit.Length; i++) {
					outString = Path.Combine(outString, filesplit[i]);
				}
			}
			else if (filesplit[0] == "..") {//then it's a sibling or ancestor of baseDirectory
				int top = -1;
				for (int i = 0; i <= filesplit.Count() - 1; i++) {
					if (filesplit[i] != "..") {
						break;
					}
					top = i;
				}

				outString = Path.GetPathRoot(baseDirectory);

				top++;
				for (int i = 1; i < basesplit.Length - top; i++) {
					outString = Path.Combine(outString, basesplit[i]);
				}
				for (int i = top; i < filesplit.Length; i++) {
					outString = Path.Combine(outString, filesplit[i]);
				}
			}
			else {
				outString = filename;
			}

			return outString;
		}

		/// <summary>
		/// Thresholds are strict, so exactly 1024 bytes prints "1024 Bytes" while 1536 prints "1.5
		/// KB"; values are rounded to three decimals in the current culture's format.
		/// </summary>
		public static string PrettyByteCount(long numBytes) {
			if (numBytes > 1073741824) {
				return System.Math.Round((numBytes / 1073741824m), 3).ToString() + " GB";
			}
			else if (numBytes > 1048576) {
				return System.Math.Round((numBytes / (double)1048576), 3).ToString() + " MB";
			}
			else if (numBytes > 1024) {
				return System.Math.Round((numBytes / (double)1024), 3).ToString() + " KB";
			}
			else {
				return numBytes.ToString() + " Bytes";
			}
		}
	}
}
