/*
 * Temporarily changes the process working directory and restores the captured original on Dispose,
 * for use in a using block; a null or empty target or a failed change leaves the directory as it
 * was, and restore failures are swallowed.
 */
using System;
using System.IO;

namespace Utility.Files {
	public class SetCurrentDirectory : IDisposable {
		readonly string _initialDirectory;
		public SetCurrentDirectory(string newCurDirectory) {
			this._initialDirectory = Directory.GetCurrentDirectory();
			if (string.IsNullOrEmpty(newCurDirectory)) {
				return;
			}
			try {
				Directory.SetCurrentDirectory(newCurDirectory);
			} catch {
				;
			}
		}

		#region IDisposable Support
		private bool disposedValue = false;

		protected virtual void Dispose(bool disposing) {
			if (!disposedValue) {
				if (disposing) {
					try {
						if (!string.IsNullOrEmpty(this._initialDirectory)) {
							Directory.SetCurrentDirectory(this._initialDirectory);
						}
					} catch {
						;
					}
				}

				disposedValue = true;
			}
		}

		public void Dispose() {
			Dispose(true);
		}
		#endregion
	}
}
