/*
 * Entry point that turns command-line arguments into a single Command run. It makes up to three
 * passes over the arguments. The first sets debug mode. The second runs a command file if a
 * -CommandFile= argument names an existing one. The third splits what is left into a command name,
 * key=value pairs and positional arguments, then dispatches by name through Command.ExecuteWith.
 */
using RasMapperLib;
using RasMapperLib.Scripting;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;
using Utility.Files;
using Utility.Progress;

namespace RasProcess
{
    class Program
    {
        public const string ArgCommandFile = "-CommandFile=";
        public const string ArgCommand = "-Command=";
        public const string ArgDebug = "-debug";

        static void Main(string[] args)
        {
            if (args.Length == 0)
            {
                Usage();
                return;
            }

            // Debug mode is set before either execution path, so it applies to command files as
            // well.
            foreach (var arg in args)
            {
                if (arg.Equals(ArgDebug, StringComparison.InvariantCultureIgnoreCase))
                {
                    SharedData.DebugMode = true;
                }
            }

            // Check for command file path
            foreach (string arg in args)
            {
                // Only the first -CommandFile= argument is used, and once it is found every other
                // argument is ignored, whether or not the file exists.
                if (arg.StartsWith(ArgCommandFile, StringComparison.InvariantCultureIgnoreCase))
                {
                    string cmdFile = arg.Substring(ArgCommandFile.Length);
                    if (Paths.FileExistsLong(cmdFile))
                    {
                        // Execute commands in file
                        Command cmd = Command.XMLLoad(cmdFile);
                        if (cmd == null)
                        {
                            Console.WriteLine("Command file could not be parsed.");
                            Usage();
                            return;
                        }
                        cmd.Execute(ProgressReporter.ConsoleWrite());
                        return;
                    }
                    else
                    {
                        Console.Error.WriteLine("File not found: " + cmdFile);
                        return;
                    }
                }
            }

            // Parse command, key=value arguments and remaining arguments
            string command = "";
            Dictionary<string, string> kvpArgs = new Dictionary<string, string>();
            List<string> otherArgs = new List<string>();

            foreach (var arg in args)
            {
                // -debug was taken in the first pass; it is neither the command nor one of its arguments.
                if (arg.Equals(ArgDebug, StringComparison.InvariantCultureIgnoreCase))
                    continue;
                if (arg.StartsWith(ArgCommand, StringComparison.InvariantCultureIgnoreCase))
                {
                    command = arg.Substring(ArgCommand.Length);
                }
                else if (arg.Contains("="))
                {
                    // Empty pieces are dropped, so "out=" and "a=b=c" both leave a count other
                    // than two and end the program with usage; a value therefore cannot itself
                    // contain '='.
                    var kvp = arg.Split(new char[] { '=' }, StringSplitOptions.RemoveEmptyEntries);
                    if (kvp == null || kvp.Length != 2)
                    {
                        Usage();
                        return;
                    }

                    string key = kvp[0];
                    // One leading dash is removed, so "-out=x.hdf" and "out=x.hdf" give the same
                    // key; when a key is repeated, its last value is kept.
                    if (key.StartsWith("-"))
                        key = key.Substring(1);
                    kvpArgs[key] = kvp[1];
                }
                else
                {
                    otherArgs.Add(arg);
                }
            }

            if (string.IsNullOrEmpty(command))
            {
                // No command found in "-Command=" parameter, maybe it was listed as first argument (without the option label)
                string first = args.FirstOrDefault(a => !a.Equals(ArgDebug, StringComparison.InvariantCultureIgnoreCase));
                if (first != null && !first.Contains('='))
                {
                    command = first;
                    // Removes only the first matching entry, so a later positional argument equal
                    // to the command name is kept.
                    otherArgs.Remove(command);
                }
                else
                {
                    Console.WriteLine("No valid Command found.");
                    Usage();
                    return;
                }
            }

            Command.ExecuteWith(command, kvpArgs, otherArgs, ProgressReporter.ConsoleWrite());
        }

        private static void Usage()
        {
            Console.WriteLine("We really need a usage dialogue once this gets to be more solid.");
        }

        private static void ProcessCommands(string[] args)
        {
            if (args == null || args.Length == 0)
                throw new Exception("No valid arguments to process");
        }
    }
}
