using System;
using System.IO;

namespace Utility
{
    /// <summary>
    /// Handy IDispoable that should make it easier to work with temp files safely.
    /// </summary>
    public sealed class TempFile : IDisposable
    {
        string _path;

        /// <summary>
        /// GetTempFileName creates an empty file on disk, which this instance then owns and
        /// deletes.
        /// </summary>
        public TempFile() : this(System.IO.Path.GetTempFileName()) { }

        /// <summary>
        /// A path supplied by the caller is also deleted on dispose.
        /// </summary>
        public TempFile(string path)
        {
            if (String.IsNullOrEmpty(path))
                throw new ArgumentNullException("path");
            _path = path;
        }

        public string Path
        {
            get
            {
                // A null _path marks the instance as disposed.
                if (_path == null) throw new ObjectDisposedException(GetType().Name);
                return _path;
            }
        }

        /// <summary>
        /// Deletes the file if Dispose was never called.
        /// </summary>
        ~TempFile() { Dispose(false); }

        public void Dispose() { Dispose(true); }

        void Dispose(bool disposing)
        {
            if (disposing)
                GC.SuppressFinalize(this);
            // Clearing _path makes repeated Dispose calls and the finalizer do nothing more. A
            // failed delete leaves the file behind but still counts as disposed.
            if (_path != null)
            {
                // ignore errors if we can't delete the file
                try { File.Delete(_path); }
                catch { }
                _path = null;
            }
        }
    }
}
