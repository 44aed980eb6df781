/*
 * Checks that the given directory exists and throws a general Exception naming the path when it
 * does not.
 */
using System;
using System.IO;

namespace Utility.Files
{
    public class Diff
    {
        public static void MakeBaseDiff(string dir, bool recurse = true)
        {
            if (!Directory.Exists(dir))
            {
                throw new Exception(dir + " does not exist.");
            }

        }
    }
}
