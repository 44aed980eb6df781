/*
 * Writes an HDF summary of a directory tree. Root attributes record when, where and by whom the
 * summary was made, and each file under the directory becomes a dataset carrying its byte length
 * and SHA-1 hash. ExecuteWith takes the directory and the output name as its two positional
 * arguments, checks them, then calls Execute. Execute opens the writer and hands it to
 * RecurseDiff, which walks the tree depth-first.
 */
using H5Assist;
using RasMapperLib.Scripting;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Xml.Linq;
using Utility.Extensions;
using Utility.Files;
using Utility.Progress;

namespace RasProcess.Commands
{
    public class GenerateDirectorySummary : Command
    {
        public override string CommandName => "DirectorySummary";

        public string DirectoryName { get; private set; }
        public string OutputFilename { get; private set; }

        /// <summary>
        /// One SHA1 instance is created once and reused by every RecurseDiff call, for every file
        /// in every run.
        /// </summary>
        private static SHA1 Hasher = SHA1.Create();

        public override void Execute(ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            // The full path serves as both the root of the walk and the Root Directory attribute,
            // so a relative argument is resolved against the current directory.
            string dirName = Path.GetFullPath(DirectoryName);
            // The output always gets the .hdf extension, whatever was passed: "summary.txt"
            // becomes "summary.hdf" and "summary" becomes "summary.hdf".
            string outFile = Path.ChangeExtension(OutputFilename, ".hdf");
            // An existing output is deleted with a warning rather than rejected, which is why
            // ValidateArguments does not check for it.
            if (Paths.FileExistsLong(outFile))
            {
                prog.ReportMessage("Output filename already exists, deleting " + outFile.InDoubleQuotes(), MessageType.Warning);
                File.Delete(outFile);
            }

            using (var h5w = new H5Writer(outFile))
            {
                h5w.WriteAttribute("/", "Time Generated", DateTime.Now.ToString());
                h5w.WriteAttribute("/", "Root Directory", dirName);
                h5w.WriteAttribute("/", "User", Environment.UserName);

                // The empty relative path makes every dataset path start with "/", e.g. a
                // top-level file readme.txt becomes "/readme.txt".
                RecurseDiff(h5w, dirName, "");
            }
        }

        /// <summary>
        /// Visits the subdirectories before the files of the current directory, extending relative
        /// with "/" and the folder name, so a file at root\a\b.dat becomes dataset "/a/b.dat".
        /// </summary>
        private static void RecurseDiff(H5Writer h5w, string rootDir, string relative)
        {
            foreach (string dir in Directory.GetDirectories(rootDir))
            {
                // Directory group names keep the full folder name, dots included, so "v1.2" stays
                // "v1.2" and each folder maps to its own group.
                string name = Path.GetFileName(dir);
                RecurseDiff(h5w, dir, relative + "/" + name);
            }

            foreach (string f in Directory.GetFiles(rootDir))
            {
                string name = Path.GetFileName(f);
                string dataset = relative + "/" + name;
                var fi = new FileInfo(f);
                // Each file gets a one-element int dataset that exists only to carry the Length
                // and Hash attributes.
                h5w.WriteArray(dataset, new int[1]);
                h5w.WriteAttribute(dataset, "Length", fi.Length);
                // The whole file is read into memory before hashing, and the attribute holds the
                // 20-byte SHA-1 digest of its contents.
                h5w.WriteAttribute(dataset, "Hash", Hasher.ComputeHash(File.ReadAllBytes(f)));
            }
        }

        public override void ExecuteWith(System.Collections.Generic.Dictionary<string, string> kvpArgs, System.Collections.Generic.List<string> otherArgs, ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            // Keyed arguments are ignored, and exactly two positional arguments are required, with
            // the directory first.
            if (otherArgs.Count != 2)
            {
                prog.ReportError("Need 2 arguments: Directory and Output Filename");
                return;
            }

            DirectoryName = otherArgs[0];
            OutputFilename = otherArgs[1];

            // Validation happens here rather than in Execute, so a direct Execute call runs with
            // whatever DirectoryName and OutputFilename are set.
            if (!ValidateArguments(prog))
                return;

            // Execute
            Execute(prog);
        }

        public override bool ValidateArguments(ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            if (!Directory.Exists(DirectoryName))
            {
                prog.ReportError("Directory " + DirectoryName.InDoubleQuotes() + " does not exist.");
                return false;
            }

            if (string.IsNullOrEmpty(OutputFilename))
            {
                prog.ReportError("Output Filename not set.");
                return false;
            }

            return true;
        }

        protected override void XMLLoadTags(XElement ele)
        {
            throw new NotImplementedException();
        }

        protected override void XMLSaveTags(XElement ele)
        {
            throw new NotImplementedException();
        }
    }
}
