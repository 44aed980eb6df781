/*
 * Parses lines of delimiter-separated key/value pairs from a file or a string array into
 * dictionaries, either keeping one value per key or collecting every value per key.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace Utility.IO
{
   public static class File
   {
      public static void ParseKVPDelimitedFile(string filename, char delimeter, out Dictionary<string, string> kvp)
      {
         var lines = System.IO.File.ReadAllLines(filename); kvp = new Dictionary<string, string>();
         foreach (var l in lines)
         {
            var arr = l.Split(delimeter);
            // Lines without the delimiter are skipped; keys are trimmed and compared
            // case-sensitively.
            if (arr.Length >= 2)
            {
               var key = arr[0].Trim();
               var value = "";
               if (arr.Length == 2)
               {
                  value = arr[1].Trim();
               }
               else
               {
                  // the value can contain the delimiter, so split from the first only
                  value = l.Substring(l.IndexOf(delimeter) + 1);
               }
               // The first occurrence wins; later lines with the same key are ignored.
               if (!kvp.ContainsKey(key))
               {
                  kvp[key] = value;
               }
            }
         }
      }

      public static void ParseKVPDelimitedFile(string filename, char delimeter, out Dictionary<string, List<string>> kvp)
      {
         ParseKVPDelimitedFile(System.IO.File.ReadAllLines(filename), delimeter, out kvp);
      }


      public static void ParseKVPDelimitedFile(string[] lines, char delimeter, out Dictionary<string, List<string>> kvp)
      {
         kvp = new Dictionary<string, List<string>>();
         foreach (var l in lines)
         {
            var arr = l.Split(delimeter);
            // Unlike the single-value overload, lines with extra delimiters are dropped rather
            // than joined.
            if (arr.Length == 2)
            {
               var key = arr[0].Trim();
               var value = arr[1].Trim();
               // Repeated keys collect their values in line order.
               if (kvp.ContainsKey(key))
               {
                  kvp[key].Add(value);
               }
               else
               {
                  var list = new List<string>();
                  list.Add(value);
                  kvp[key] = list;
               }
            }
         }
      }
   }
}
