/*
 * Converts paths between absolute form and a form relative to another file's directory, splitting
 * directories on the platform separator and walking the segments; both directions return an empty
 * string for an empty filename.
 */
using System;
using System.IO;

namespace Utility.IO
{
   public static class Path
   {
      /// <summary>
      ///   Makes an absolute filename relative to the directory of a base filename</summary>
      /// <param name="filename">
      ///   The absolute target filename</param>
      /// <param name="baseFilename">
      ///   The absolute base filename path. The target will be made relative to the basename's directory
      /// </param>
      public static string MakeRelative(string filename, string baseFilename)
      {
         if (string.IsNullOrEmpty(filename))
            return "";
         string result = "";
         string dirBase = System.IO.Path.GetDirectoryName(baseFilename);
         string dirTarget = System.IO.Path.GetDirectoryName(filename);
         if (dirBase == dirTarget)
         {
            result = System.IO.Path.Combine(".", System.IO.Path.GetFileName(filename));
         }
         else
         {
            // dbarr holds the target's directory segments and trarr the base's.
            string[] dbarr = dirTarget.Split(System.IO.Path.DirectorySeparatorChar);
            string[] trarr = dirBase.Split(System.IO.Path.DirectorySeparatorChar);
            // Ends as the index of the last leading segment both share, compared
            // case-insensitively; -1 means even the first segment differs, as with different
            // drives, and the target is returned unchanged.
            int commonindex = -1;
            for (int i = 0; i <= trarr.Length - 1; i++)
            {
               if (i <= dbarr.Length - 1)
               {
                  if (trarr[i].ToUpper() == dbarr[i].ToUpper())
                  {
                     commonindex = i;
                  }
                  else
                  {
                     break;
                  }
               }
            }
            if (commonindex < 0)
            {
               result = filename;
            }
            else
            {
               // When the whole base directory is shared, the target lies below it and the result
               // starts at ".".
               if (commonindex == trarr.Length - 1)
               {
                  result = ".";
               }
               else
               {
                  // One ".." per base segment past the shared prefix. Example on Windows: base
                  // C:\a\b\base.txt and target C:\a\c\f.txt share segments up to index 1, giving
                  // ..\c\f.txt.
                  for (int i = commonindex + 1; i <= trarr.Length - 1; i++)
                  {
                     result = System.IO.Path.Combine(result, "..");
                  }
               }
               for (int i = commonindex + 1; i <= dbarr.Length - 1; i++)
               {
                  result = System.IO.Path.Combine(result, dbarr[i]);
               }
               result = System.IO.Path.Combine(result, System.IO.Path.GetFileName(filename));
            }
         }
         return result;
      }

      /// <summary>
      ///   Makes a relative filename absolute to the directory of a base filename</summary>
      /// <param name="filename">
      ///   The relative target filename</param>
      /// <param name="baseFilename">
      ///   The absolute base filename path. The target will be made relative to the basename's directory
      /// </param>
      public static string MakeAbsolute(string filename, string baseFilename)
      {
         if (string.IsNullOrEmpty(filename))
            return "";
         string result = "";
         string dirBase = System.IO.Path.GetDirectoryName(baseFilename);
         string[] trarr = dirBase.Split(System.IO.Path.DirectorySeparatorChar);
         string[] dbarr = filename.Split(System.IO.Path.DirectorySeparatorChar);
         // Only the platform separator splits segments, so on Windows ".\x" is resolved but "./x"
         // falls through unchanged.
         if (dbarr[0] == ".")
         {
            result = dirBase;
            for (int i = 1; i <= dbarr.Length - 1; i++)
            {
               result = System.IO.Path.Combine(result, dbarr[i]);
            } 
         }
         else if (dbarr[0] == "..")
         {
            // Index of the last leading ".."; one more than it is both the number of levels to
            // climb and the index of the first real segment.
            int commonIndex = -1;
            for (int i = 0; i <= dbarr.Length - 1; i++)
            {
               if (dbarr[i] != "..")
               {
                  break;
               } 
               commonIndex = i;
            }
            result = System.IO.Path.GetPathRoot(dirBase);
            commonIndex += 1;
            // Keeps the base segments after the root, minus one per level climbed. Example: base
            // C:\a\b\base.txt with ..\c\f.txt climbs 1 and numUp is 3-1-1=1, so C:\ plus a, c and
            // f.txt gives C:\a\c\f.txt.
            var numUp = trarr.Length - 1 - commonIndex;
            for (int i = 1; i <= numUp; i++)
            {
               result = System.IO.Path.Combine(result, trarr[i]);
            }
            for (int i = commonIndex; i <= dbarr.Length - 1; i++) 
            {
               result = System.IO.Path.Combine(result, dbarr[i]);
            }
         }
         else
         {
            // Paths with no leading "." or ".." segment, absolute or bare, are returned as given.
            result = filename;
         }
         return result;
      }
   }
}
