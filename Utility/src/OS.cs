using System;

namespace Utility
{
    /// <summary>
    /// OS specific functions that are helpful
    /// </summary>
    public static class OS
    {
        /// <summary>
        /// Prepend a directory to the path, if it does not exist
        /// </summary>
        /// <param name="dir"></param>
        public static void PrependToPathIfDNE(string dir)
        {
            var path = System.Environment.GetEnvironmentVariable("PATH");
            // PATH entries are separated by ';'. Matching is exact text apart from case, so "C:\x"
            // and "C:\x\" count as different entries.
            var toks = path.Split(';');
            bool exists = false;
            foreach (var tok in toks)
            {
                if (string.Equals(tok, dir, StringComparison.CurrentCultureIgnoreCase))
                {
                    exists = true; break;
                }
            }
            if (!exists)
            {
                path = dir + ";" + path;
                // This changes PATH only for the current process and for processes it starts
                // afterwards.
                System.Environment.SetEnvironmentVariable("PATH", path);
            }
        }
    }
}
