/*
 * Opens the RAS Mapper window with a list of map files loaded and keeps the process running until
 * that window closes.
 */
using CommandLine;
using RasMapperLib;
using System;
using System.IO;
using System.Windows.Forms;

namespace FiaTools
{
    [Verb(Verb, HelpText = "Launch RAS Mapper and Display Layers")]
    public class LaunchMapper
    {
        public const string Verb = "map";

        [Option('m', "maplist", Required = true, HelpText = "Commna Seperated List of Maps To Add to Mapper. Must exist.")]
        public string MapList { get; set; }

        public int Execute()
        {
            TextWriter writer = Console.Out;

            //  Display RAS Mapper
            string[] files = MapList.Split(new[] { ", ", "," }, StringSplitOptions.RemoveEmptyEntries);

            // The list is split on ", " or "," with empty entries dropped, so "a.hdf, b.hdf,"
            // gives two files.
            RASMapperCom mm = new RASMapperCom();
            mm.ShowRasMapper("", "");

            SharedData.LandCoverDestinationFolder = "C:\\Temp";
            SharedData.LandCoverSourceFolder = "C:\\Temp";
            SharedData.RasMapper.AddFiles(files, null);

            // Application.Run blocks on the window's message loop, so Execute returns 0 only after
            // the mapper is closed.
            Application.Run(SharedData.RasMapper);

            return 0;
        }
    }

}
