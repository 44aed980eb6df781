/*
 * Prints a detailed dump of a TIFF file's internal structure through the progress reporter.
 * ExecuteWith takes the first positional argument as the file and calls Execute. Execute checks
 * that the file exists, opens it with TiffFile and passes it to DeepObjectInspection.Print,
 * labelled with the quoted filename.
 */
using RasMapperLib.Scripting;
using System;
using System.Linq;
using System.Xml.Linq;
using TiffBinaryReader;
using Utility.Extensions;
using Utility.Files;
using Utility.Progress;
using Utility.Systems;

namespace RasProcess
{
    public class TiffDiagnostic : Command
    {
        public override string CommandName => "TiffDiag";

        public string Filename { get; set; }

        public override void Execute(ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            if (!ValidateArguments(prog))
                return;

            // The file is held open only while it is being printed.
            using (var tiff = new TiffFile(Filename))
            {
                DeepObjectInspection.Print(tiff, Filename.InDoubleQuotes(), prog);
            }
        }

        public override void ExecuteWith(System.Collections.Generic.Dictionary<string, string> kvpArgs, System.Collections.Generic.List<string> otherArgs, ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            // Keyed arguments are ignored, and any positional arguments after the first are
            // dropped.
            if (otherArgs.Count == 0)
            {
                prog.ReportError("No Tiff filename provided.");
                return;
            }
            Filename = otherArgs.First();

            Execute(prog);
        }

        public override bool ValidateArguments(ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            // Execute runs this check itself, so a direct Execute call with a missing file also
            // stops with an error.
            if (!Paths.FileExistsLong(Filename))
            {
                prog.ReportError(Filename + " does not exist");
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
