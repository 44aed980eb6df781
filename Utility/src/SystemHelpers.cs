/*
 * Opens a URL with the shell's default handler; UseShellExecute lets the operating system choose
 * the program, and null or empty input does nothing.
 */
using System.Diagnostics;

namespace Utility
{
    public static class SystemHelpers
    {
        /// <summary>
        /// Launch URL in brand agnostic browser
        /// </summary>
        public static void LaunchBrowser(string url)
        {
            if (string.IsNullOrEmpty(url)) return;

            var psinfo = new ProcessStartInfo()
            {
                FileName = url,
                UseShellExecute = true
            };
            Process.Start(psinfo);
        }
    }
}
