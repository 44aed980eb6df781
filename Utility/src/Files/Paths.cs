/*
 * Path validation, collision-free file naming, and a file-existence check that works for paths at
 * or beyond the Windows MAX_PATH length. GetUniqueFileName uses FileExistsLong as its default
 * existence test, and FileExistsLong switches to a directory-by-directory walk for long paths.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;

namespace Utility.Files {
	public static class Paths {
		//windows MAX_PATH
		private const int MAX_PATH = 260;
		public static bool IsValidPath(string path) {
			return !string.IsNullOrWhiteSpace(path) && path.IndexOfAny(Path.GetInvalidPathChars().ToArray()) == -1;
		}
		/// <summary>
		/// Also rejects rooted paths whose root is just a separator, such as \foo on Windows, so a
		/// drive or share root is required.
		/// </summary>
		public static bool IsValidAbsolutePath(string path) {
			return
				!string.IsNullOrWhiteSpace(path)
				&& path.IndexOfAny(Path.GetInvalidPathChars().ToArray()) == -1
				&& Path.IsPathRooted(path)
				&& Path.GetPathRoot(path).Equals(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal) == false;
		}

		public static string GetUniqueFileName(string pathWithoutExtension, string extension, Func<string, bool> checkExists = null) {
			if (extension.Length > 0) {
				if (extension[0] != '.') {
					extension = extension.Insert(0, ".");
				}
			}

			var functionFileExists = checkExists;
			if (functionFileExists == null) {
				functionFileExists = (fn) => {
					return FileExistsLong(fn);
				};
			}

			// Each round bumps a trailing (n) counter: if report exists it becomes report (1),
			// then report (1) becomes report (2); a non-numeric suffix like report (x) gets (1)
			// appended instead.
			while (functionFileExists(pathWithoutExtension + extension)) {
				if (pathWithoutExtension[pathWithoutExtension.Length - 1] == ')') {
					int i = pathWithoutExtension.Length - 2;
					string num = "";
					while (i >= 0 && pathWithoutExtension[i] != '(') {
						num = num.Insert(0, pathWithoutExtension[i].ToString());
						i--;
					}
					if (i < 0 || int.TryParse(num, out var n) == false) {
						pathWithoutExtension += " (1)";
						continue;
					}

					pathWithoutExtension = pathWithoutExtension.Remove(i > 0 && pathWithoutExtension[i - 1] == ' ' ? i - 1 : i);
					pathWithoutExtension = pathWithoutExtension + " (" + (n + 1) + ")";
					continue;
				}
				else {
					pathWithoutExtension += " (1)";
					continue;
				}
			}

			return pathWithoutExtension + extension;
		}

		public static bool FileExistsLong(string path) {
			// A null path has no length, so it falls through to File.Exists, which returns false.
			if (path?.Length >= MAX_PATH) {
				return FileExistsLongInternal(path);
			} else {
				return File.Exists(path);
			}
		}

		/// <summary>
		/// Splits on backslashes and opens the longest leading prefix under MAX_PATH directly. It
		/// then walks the remaining segments through GetDirectories with case-sensitive name
		/// matches, and finally looks for the last segment among the files.
		/// </summary>
		private static bool FileExistsLongInternal(string path) {
			var dirHierarchy = path.Split('\\');
			var dirBuilding = new StringBuilder(dirHierarchy[0]);

			for (int ind = 1; ind < dirHierarchy.Length; ind++) {
				if (dirBuilding.Length + dirHierarchy[ind].Length >= MAX_PATH) {
					dirHierarchy = dirHierarchy.Skip(ind).ToArray();
					break;
				}
				dirBuilding.Append("\\" + dirHierarchy[ind]);
			}

			var di = new DirectoryInfo(dirBuilding.ToString());
			var cnt = di.Exists;
			if (cnt) {
				for (int i = 0; i < dirHierarchy.Length - 1 && cnt; i++) {
					cnt = false;
					foreach (var dir in di.GetDirectories()) {
						if (dir.Name == dirHierarchy[i]) {
							di = dir;
							cnt = true;
							break;
						}
					}
				}
				if (cnt) {
					cnt = false;
					foreach (var file in di.GetFiles()) {
						if (file.Name == dirHierarchy[dirHierarchy.Length - 1]) {
							cnt = true;
							break;
						}
					}
				}
			}

			return cnt;
		}
	}
}
