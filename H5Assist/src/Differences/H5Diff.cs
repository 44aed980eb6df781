/*
 * Compares two hierarchical data files, a base and a new one, and writes what differs to a
 * ProgressReporter as console-only messages. Diff turns its extra arguments into included and
 * ignored paths, opens both files with H5Reader, and calls DiffRecurseGroup for each included
 * group found in both files. For each group, DiffRecurseGroup compares the group's attributes,
 * then the datasets directly inside it, then recurses into the subgroups the two files share.
 * DiffPrintBoth and DiffCollections sort names into base-only, new-only and common lists. The
 * typed DiffBuffer overloads and DiffCompound compare the values. The console foreground colour
 * acts as shared state: headers print in green and difference lines in red.
 */
using H5Assist.Identifiers; //CompoundFieldDefinition
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Utility.Extensions;
using Utility.Files;
using Utility.Progress;
using ConsoleColor = System.ConsoleColor;

namespace H5Assist.Differences
{
  public static class H5Diff
  {
    #region Public Methods

    /// <summary>
    /// Checks that both files exist, then parses extraArgs: "-path" ignores a subgroup, and "+path"
    /// or a bare path adds a starting group. Any exception raised inside the main try block goes to
    /// prog.ReportError and is not rethrown.
    /// </summary>
    public static void Diff(string fileBase, string fileNew, ProgressReporter prog, IList<string> extraArgs = null)
    {
      try
      {
        // Enlarges the console buffer to short.MaxValue - 1 lines so that long diff output is not
        // scrolled away. The exceptions raised when output is redirected or the platform cannot
        // resize the buffer are swallowed, so the diff still runs.
        Console.SetBufferSize(Console.BufferWidth, short.MaxValue - 1);
      }
      catch (IOException) { }
      catch (PlatformNotSupportedException) { }

      if (extraArgs == null)
      {
        // A null argument list behaves like an empty one, so the whole file is compared from the
        // root.
        extraArgs = new List<string>();//Empty is fine.
      }

      try
      {
        // A missing file ends the run with a console message rather than an error report or
        // exception.
        if (!Paths.FileExistsLong(fileBase))
        {
          prog.ReportMessage("Base file " + fileBase.InDoubleQuotes() + " does not exist.", MessageType.ConsoleLogOnly);
          return;
        }

        if (!Paths.FileExistsLong(fileNew))
        {
          prog.ReportMessage("New file " + fileNew.InDoubleQuotes() + " does not exist.", MessageType.ConsoleLogOnly);
          return;
        }

        prog.ReportMessage("BASE Filename: " + fileBase.InParentheses(), MessageType.ConsoleLogOnly);
        prog.ReportMessage("NEW Filename: " + fileNew.InParentheses() + Environment.NewLine, MessageType.ConsoleLogOnly);

        List<string> includedPaths = new List<string>();
        List<string> ignoredPaths = new List<string>();

        // For example, arguments "-/a/b", "+/c" and "/d" give ignoredPaths ["/a/b"] and
        // includedPaths ["/c", "/d"]; the prefix character is stripped with Substring(1).
        foreach (string extraArg in extraArgs)
        {
          if (extraArg.StartsWith("-"))
          {
            ignoredPaths.Add(extraArg.Substring(1));
            prog.ReportMessage("Skipping " + ignoredPaths.Last().InDoubleQuotes(), MessageType.ConsoleLogOnly);
          }
          else if (extraArg.StartsWith("+"))
          {
            includedPaths.Add(extraArg.Substring(1));
            prog.ReportMessage("Including " + includedPaths.Last().InDoubleQuotes(), MessageType.ConsoleLogOnly);
          }
          else
          {
            includedPaths.Add(extraArg);
            prog.ReportMessage("Including " + includedPaths.Last().InDoubleQuotes(), MessageType.ConsoleLogOnly);
          }
        }

        // With only "-" arguments, or none at all, the comparison starts at the root group "/".
        if (includedPaths.Count == 0)
        {
          includedPaths.Add("/");
          prog.ReportMessage("Starting at /", MessageType.ConsoleLogOnly);
        }

        // Both readers stay open for every included path and are disposed even when an exception
        // escapes to the catch below.
        using (H5Reader hrA = new H5Reader(fileBase))
        {
          using (H5Reader hrB = new H5Reader(fileNew))
          {
            foreach (string path in includedPaths)
            {
              // pathExists holds the result for the base file and bothExist the result for the new
              // file.
              bool pathExists = hrA.ExistsAsGroup(path);
              bool bothExist = hrB.ExistsAsGroup(path);
              // A path missing from either file is reported, and the loop moves on to the next
              // included path.
              if (!pathExists && !bothExist)
              {
                prog.ReportError($"Error: Selected path does not exist in either file.");
              }
              else if (!pathExists)
              {
                prog.ReportError($"Error: Selected path does not exist in {fileBase.InDoubleQuotes()}");
              }
              else if (!bothExist)
              {
                prog.ReportError($"Error: Selected path does not exist in {fileNew.InDoubleQuotes()}");
              }
              else
              {
                // An included path is not checked against ignoredPaths here; only subgroups met
                // during recursion are matched against that list in DiffSubgroups.
                DiffRecurseGroup(hrA, hrB, path, ignoredPaths, prog);
              }
            }
          }
        }
      }
      catch (Exception exn)
      {
        // Only the message is reported, and any included paths still unprocessed are abandoned.
        prog.ReportError(exn.Message);
      }
    }

    #endregion Public Methods

    #region Private Methods

    /// <summary>
    /// Prints the group header in green, then switches to red so that every difference line below
    /// it is red. The order is attributes, local datasets, then subgroups, so a group's own
    /// differences appear before its nested output. ResetColor at the end restores the default
    /// colour when the recursion unwinds.
    /// </summary>
    private static void DiffRecurseGroup(H5Reader hrA, H5Reader hrB, string path, List<string> ignorePaths, ProgressReporter prog)
    {
      Console.ForegroundColor = ConsoleColor.Green;
      prog.ReportMessage("GROUP: " + path, MessageType.ConsoleLogOnly);
      Console.ForegroundColor = ConsoleColor.Red;

      DiffAttributes(hrA, hrB, path, prog);
      DiffGroupLocalDatasets(hrA, hrB, path, prog);

      DiffSubgroups(hrA, hrB, path, ignorePaths, prog);

      Console.ResetColor();
    }

    /// <summary>
    /// Finds the datasets contained *directly* within the specified group.
    /// </summary>
    /// <param name="hrA"></param>
    /// <param name="hrB"></param>
    /// <param name="path">The study group (with leading slash, but no trailing slash), or '/' for the root group.</param>
    private static void DiffGroupLocalDatasets(H5Reader hrA, H5Reader hrB, string path, ProgressReporter prog)
    {
      // The names are fully qualified, so a dataset with the same full path in both files yields
      // an identical string, which DiffCollections can match.
      List<string> fullyQualifiedDatasetsA = hrA.GetFullyQualifiedDatasetNames(path);
      List<string> fullyQualifiedDatasetsB = hrB.GetFullyQualifiedDatasetNames(path);

      // Datasets found in only one file are listed by DiffPrintBoth, but only datasets present in
      // both files have their content compared.
      DiffPrintBoth(fullyQualifiedDatasetsA, fullyQualifiedDatasetsB, "Datasets", out var commonElements, prog);

      foreach (string datasetPath in commonElements)
      {
        DiffDataset(hrA, hrB, datasetPath, prog);
      }
    }

    /// <summary>
    /// Compares one dataset's attributes, then its element type and shape. Values are read and
    /// compared only when the type, the rank and every dimension length all match.
    /// </summary>
    private static void DiffDataset(H5Reader hrA, H5Reader hrB, string path, ProgressReporter prog)
    {
      Console.ForegroundColor = ConsoleColor.Green;
      prog.ReportMessage("DATASET: " + path, MessageType.ConsoleLogOnly);
      Console.ForegroundColor = ConsoleColor.Red;

      DiffAttributes(hrA, hrB, path, prog);

      Type baseType = hrA.GetDatasetType(path);
      Type newType = hrB.GetDatasetType(path);
      // Set to false by any mismatch in type, rank or extent, which skips reading the data
      // altogether.
      bool readSameType = true;

      if (baseType != newType)
      {
        prog.ReportMessage("  Different dataset types. Base: " + baseType.ToString() + ", New: " + newType.ToString(), MessageType.ConsoleLogOnly);
        readSameType = false;
      }

      long[] baseDims = hrA.GetDatasetDimensions(path);

      // The local function captures baseType, baseDims and prog. It saves the current colour and
      // restores it afterwards, so later lines stay red.
      void PrintNotImpl()
      {
        ConsoleColor c = Console.ForegroundColor;
        Console.ForegroundColor = ConsoleColor.White;
        prog.ReportMessage("Diff not implemented for " + baseType.ToString() + " with " + baseDims.Length + " dimensions.", MessageType.ConsoleLogOnly);
        Console.ForegroundColor = c;
      }

      long[] newDims = hrB.GetDatasetDimensions(path);
      // With different ranks, the per-dimension loop is skipped because dimension indices would
      // not line up.
      if (baseDims.Length != newDims.Length)
      {
        prog.ReportMessage("  Different number of dataset dimensions.", MessageType.ConsoleLogOnly);
        readSameType = false;
      }
      else
      {
        for (int i = 0; i < baseDims.Length; i++)
        {
          long baseDim = baseDims[i];
          long newDim = newDims[i];
          if (baseDim != newDim)
          {
            // Dimensions are reported 1-based, and every differing one is listed. For example,
            // shapes [100,3] vs [120,3] print "Dimension 1 different sizes: 100 vs 120".
            prog.ReportMessage("  Dimension " + (i+1) + " different sizes: " + baseDim + " vs " + newDim, MessageType.ConsoleLogOnly);
            readSameType = false;
          }
        }
      }

      if (readSameType)
      {
        // The prog parameter is replaced here, so value-mismatch lines from this dataset carry a
        // two-space prefix.
        prog = prog.WithMessageModifier("  ", "");

        // Dispatches on the base element type, which equals the new one at this point. float,
        // double and int handle rank 1 or 2, string handles rank 1 only, and compound datasets are
        // read as columns whatever their rank; anything else reaches PrintNotImpl.
        if (baseType == typeof(float))
        {
          if (baseDims.Length == 1)
          {
            float[] baseBuf = null;
            float[] newBuf = null;
            // The buffers are passed as null through ref for ReadDataset to fill.
            hrA.ReadDataset(path, ref baseBuf);
            hrB.ReadDataset(path, ref newBuf);
            // The 10 caps how many individual mismatches are printed; any further ones are
            // summarised in a count.
            DiffBuffer(baseBuf, newBuf, prog, 10);
          }
          else if (baseDims.Length == 2)
          {
            float[,] baseBuf = null;
            float[,] newBuf = null;
            hrA.ReadDataset(path, ref baseBuf);
            hrB.ReadDataset(path, ref newBuf);
            DiffBuffer(baseBuf, newBuf, prog, 10);
          }
          else PrintNotImpl();
        }
        else if (baseType == typeof(double))
        {
          if (baseDims.Length == 1)
          {
            double[] baseBuf = null;
            double[] newBuf = null;
            hrA.ReadDataset(path, ref baseBuf);
            hrB.ReadDataset(path, ref newBuf);
            DiffBuffer(baseBuf, newBuf, prog, 10);
          }
          else if (baseDims.Length == 2)
          {
            double[,] baseBuf = null;
            double[,] newBuf = null;
            hrA.ReadDataset(path, ref baseBuf);
            hrB.ReadDataset(path, ref newBuf);
            DiffBuffer(baseBuf, newBuf, prog, 10);
          }
          else PrintNotImpl();
        }
        else if (baseType == typeof(int))
        {
          if (baseDims.Length == 1)
          {
            int[] baseBuf = null;
            int[] newBuf = null;
            hrA.ReadDataset(path, ref baseBuf);
            hrB.ReadDataset(path, ref newBuf);
            DiffBuffer(baseBuf, newBuf, prog, 10);
          }
          else if (baseDims.Length == 2)
          {
            int[,] baseBuf = null;
            int[,] newBuf = null;
            hrA.ReadDataset(path, ref baseBuf);
            hrB.ReadDataset(path, ref newBuf);
            DiffBuffer(baseBuf, newBuf, prog, 10);
          }
          else PrintNotImpl();
        }
        else if (baseType == typeof(string))
        {
          if (baseDims.Length == 1)
          {
            string[] baseBuf = null;
            string[] newBuf = null;
            hrA.ReadDataset(path, ref baseBuf);
            hrB.ReadDataset(path, ref newBuf);
            DiffBuffer(baseBuf, newBuf, prog, 10);
          }
          else PrintNotImpl();
        }
        else if (baseType == typeof(CompoundFieldDefinition))
        {
          // Each compound dataset comes back as a map from field definition to that column's
          // values, and DiffCompound matches the columns by name.
          Dictionary<CompoundFieldDefinition, Array> cfdBase = hrA.ReadCompoundElements(path);
          Dictionary<CompoundFieldDefinition, Array> cfdNew = hrB.ReadCompoundElements(path);
          DiffCompound(cfdBase, cfdNew, prog);
        }
        else PrintNotImpl();
      }
    }

    /// <summary>
    /// Lists attributes present in only one file, with their types, then compares the types and
    /// values of the attributes both files share. The "Attribute Differences:" header is printed at
    /// most once, and only when a difference is found.
    /// </summary>
    private static void DiffAttributes(H5Reader hrA, H5Reader hrB, string path, ProgressReporter prog)
    {
      Dictionary<string, Type> attrA = hrA.GetAttributeNamesAndTypes(path);
      Dictionary<string, Type> attrB = hrB.GetAttributeNamesAndTypes(path);

      List<string> attrNamesA = attrA.Select(kvp => kvp.Key).ToList();
      List<string> attrNamesB = attrB.Select(kvp => kvp.Key).ToList();
      DiffPrintBoth(attrNamesA, attrNamesB, "Attributes", out List<string> commonAttrs, prog, (attr) =>
      {
        // The names passed here come from one file or the other, so the base type is looked up
        // first and the new type second. "(Error)" appears only if neither lookup succeeds. For
        // example, attribute units held as a string only in the new file prints "units
        // (System.String)".
        if (!attrA.TryGetValue(attr, out Type type) && !attrB.TryGetValue(attr, out type)) return "(Error)";
        return attr + " " + type.ToString().InParentheses();
      });

      // The values are indexed below using names from commonAttrs.
      Dictionary<string, object> aaA = hrA.ReadAllAttributes(path);
      Dictionary<string, object> aaB = hrB.ReadAllAttributes(path);
      bool hasHeadered = false;
      // Closes over hasHeadered, so the header line comes before the first difference, and an
      // attribute set with no differences prints nothing.
      void df() //DiffFail()
      {
        if (!hasHeadered)
        {
          hasHeadered = true;
          prog.ReportMessage("Attribute Differences:", MessageType.ConsoleLogOnly);
        }
      }

      foreach (string attr in commonAttrs)
      {
        Type baseType = attrA[attr];
        Type newType = attrB[attr];
        if (baseType != newType)
        {
          df();
          prog.ReportMessage("  </> " + attr + ": Types differ, " + baseType.ToString() + " [Base] vs " + newType.ToString() + " [New]", MessageType.ConsoleLogOnly);
        }
        else
        {
          object attrValueA = aaA[attr];
          object attrValueB = aaB[attr];
          // Primitive and string values are compared with boxed Equals, so the runtime type and
          // value must both match.
          if (baseType.IsPrimitive || baseType == typeof(string))
          {
            if (!attrValueA.Equals(attrValueB))
            {
              df();
              prog.ReportMessage("  </> " + attr + ": " + attrValueA.ToString() + " [Base] vs " + attrValueB.ToString() + " [New]", MessageType.ConsoleLogOnly);
            }
          }
          else if (attrValueA is Array arrayA && attrValueB is Array arrayB)
          {
            if (arrayA.Rank != arrayB.Rank)
            {
              df();
              prog.ReportMessage("  </> " + attr + ": Array Rank differs, " + arrayA.Rank + " vs " + arrayB.Rank, MessageType.ConsoleLogOnly);
            }
            else if (arrayA.Length != arrayB.Length)
            {
              df();
              prog.ReportMessage("  </> " + attr + ": Array lengths differ, " + arrayA.Length + " vs " + arrayB.Length, MessageType.ConsoleLogOnly);
            }
            else
            {
              //Possibly equal...
              bool isSame = true;
              int rank = arrayA.Rank;
              // Elements are fetched boxed through GetValue and compared with Equals. The loop
              // stops at the first mismatch, because only a yes/no result is needed.
              if (rank == 1)
              {
                for (int i = 0; i < arrayA.Length; i++)
                {
                  if (!arrayA.GetValue(i).Equals(arrayB.GetValue(i)))
                  {
                    isSame = false;
                    break;
                  }
                }
              }
              else if (rank == 2)
              {
                for (int i = 0; i < arrayA.GetLength(0); i++)
                {
                  for (int j = 0; j < arrayA.GetLength(1); j++)
                  {
                    if (!arrayA.GetValue(i, j).Equals(arrayB.GetValue(i, j)))
                    {
                      isSame = false;
                      break;
                    }
                  }
                  // Leaves the outer loop as soon as the inner loop has found a difference.
                  if (!isSame) break;
                }
              }
              else
              {
                // For rank above 2, only this notice is printed, and isSame stays true, so no
                // value line follows.
                df();
                prog.ReportMessage("  Data comparison not supported for Rank=" + rank, MessageType.ConsoleLogOnly);
              }

              if (!isSame)
              {
                df();
                // Rank 1 prints every element comma-joined. For example, [1, 2, 3] vs [1, 5, 3]
                // prints "</> attr: 1, 2, 3 [Base] vs 1, 5, 3 [New]". Rank 2 prints just the
                // attribute name.
                if (rank == 1)
                {
                  string[] aS = new string[arrayA.Length];
                  // Sizing both arrays from arrayA.Length is valid because the lengths were found
                  // equal above.
                  string[] bS = new string[arrayA.Length];
                  for (int i = 0; i < arrayA.Length; i++)
                  {
                    aS[i] = arrayA.GetValue(i).ToString();
                    bS[i] = arrayB.GetValue(i).ToString();
                  }
                  prog.ReportMessage("  </> " + attr + ": " + string.Join(", ", aS) + " [Base] vs " + string.Join(", ", bS) + " [New]", MessageType.ConsoleLogOnly);
                }
                else
                {
                  prog.ReportMessage("  </> " + attr, MessageType.ConsoleLogOnly);
                }
              }
            }
          }
          else
          {
            // Reached when the types match but the values are neither primitive, nor string, nor
            // both arrays.
            df();
            prog.ReportMessage("  Error comparing " + attr, MessageType.ConsoleLogOnly);
          }
        }
      }
    }

    /// <summary>
    /// Lists the subgroups present in only one file, then recurses into each common subgroup unless
    /// its full path is in ignorePaths. The match is exact string equality, so "-/a/b" skips "/a/b"
    /// and, because it is never entered, everything beneath it.
    /// </summary>
    private static void DiffSubgroups(H5Reader hrA, H5Reader hrB, string path, List<string> ignorePaths, ProgressReporter prog)
    {
      List<string> fullyQualifiedGroupsA = hrA.GetFullyQualifiedGroupNames(path);
      List<string> fullyQualifiedGroupsB = hrB.GetFullyQualifiedGroupNames(path);

      DiffPrintBoth(fullyQualifiedGroupsA, fullyQualifiedGroupsB, "Groups", out List<string> commonElements, prog);

      // The prefixed reporter is passed down, so nested group output is indented relative to this
      // group.
      prog = prog.WithMessageModifier("  ", "");

      foreach (string subgroupPath in commonElements)
      {
        if (ignorePaths.Contains(subgroupPath))
        {
          // The SKIPPING line prints in the default colour, and the saved colour is then restored
          // for the lines that follow.
          ConsoleColor consoleColor = Console.ForegroundColor;
          Console.ResetColor();
          prog.ReportMessage("SKIPPING " + subgroupPath, MessageType.ConsoleLogOnly);
          Console.ForegroundColor = consoleColor;
        }
        else
        {
          DiffRecurseGroup(hrA, hrB, subgroupPath, ignorePaths, prog);
        }
      }
    }

    /// <summary>
    /// Prints the differences between two string lists to the prog, with differences displayed in red.
    /// If there are no differences, nothing is printed.
    /// </summary>
    /// <param name="baseList">The list of elements (long paths) in the *base* H5 file</param>
    /// <param name="newList">The list of elements (long paths) in the *new* H5 file</param>
    /// <param name="elementTypeName">A type (e.g. "Datasets") in human-readable length.</param>
    private static void DiffPrintBoth(
        IList<string> baseList, IList<string> newList, string elementTypeName,
        out List<string> commonElements,
        ProgressReporter prog, Func<string, string> diffPrinter = null)
    {
      // By default, each element prints as its own name.
      if (diffPrinter == null) diffPrinter = (a) => a;

      DiffCollections(baseList, newList,
          out List<string> onlyInA, out List<string> onlyInB, out commonElements);

      // Both sections mark entries with "+"; the BASE or NEW header shows which file holds them.
      if (onlyInA.Count > 0)
      {
        prog.ReportMessage("BASE " + elementTypeName + ":", MessageType.ConsoleLogOnly);
        foreach (string element in onlyInA)
        {
          prog.ReportMessage("  + " + diffPrinter(element), MessageType.ConsoleLogOnly);
        }
      }

      if (onlyInB.Count > 0)
      {
        prog.ReportMessage("NEW " + elementTypeName + ":", MessageType.ConsoleLogOnly);
        foreach (string element in onlyInB)
        {
          prog.ReportMessage("  + " + diffPrinter(element), MessageType.ConsoleLogOnly);
        }
      }
    }

    /// <summary>
    /// Makes three lists containing the elements that are:  A alone, B alone, and both.
    /// </summary>
    /// <param name="listA">The first list</param>
    /// <param name="listB">The second list</param>
    /// <param name="aOnly">Outputs: elements that are only in listA</param>
    /// <param name="bOnly">Outputs: elements that are only in listB</param>
    /// <param name="both">Outputs: elements that are in both lists A and B</param>
    private static void DiffCollections(IList<string> listA, IList<string> listB,
        out List<string> aOnly, out List<string> bOnly, out List<string> both)
    {
      // Keeps list order: both and aOnly follow listA, and bOnly follows listB. For example, A =
      // [x, y] and B = [y, z] give aOnly [x], bOnly [z] and both [y]. Each Contains call is a
      // linear search, and a name repeated in listA is added once per occurrence.
      aOnly = new List<string>();
      bOnly = new List<string>();
      both = new List<string>();

      foreach (string item in listA)
      {
        if (listB.Contains(item)) both.Add(item);
        else aOnly.Add(item);
      }

      foreach (string item in listB)
      {
        if (!listA.Contains(item)) bOnly.Add(item);
      }
    }


    #region Compare implementations

    /// <summary>
    /// Walks the base buffer and reads the new buffer at the same index. A negative numPrinted
    /// means no limit, and DiffCompound passes -1 with a column name as header. For example, 15
    /// mismatches with numPrinted 10 print ten lines and then "... and 5 more."
    /// </summary>
    private static void DiffBuffer(float[] baseBuf, float[] newBuf, ProgressReporter prog, int numPrinted, string header = null)
    {
      if (numPrinted < 0) numPrinted = int.MaxValue;
      if (string.IsNullOrEmpty(header)) header = "Dataset";

      int numMismatch = 0;
      for (int i = 0; i < baseBuf.Length; i++)
      {
        float valBase = baseBuf[i];
        float valNew = newBuf[i];
        // != is true for NaN even against NaN, so the next line treats a pair of NaNs as equal.
        if (valBase != valNew)
        {
          if (float.IsNaN(valBase) && float.IsNaN(valNew)) continue;

          numMismatch++;
          if (numMismatch <= numPrinted)
            prog.ReportMessage("</> " + header + "[" + i + "] " + valBase + " [Base] vs " + valNew + " [New]", MessageType.ConsoleLogOnly);
        }
      }
      if (numMismatch > numPrinted) prog.ReportMessage("</> ... and " + (numMismatch - numPrinted) + " more.", MessageType.ConsoleLogOnly);
    }

    /// <summary>
    /// Rank-2 form of the float comparison; it has no header parameter and labels entries
    /// "Dataset[i,j]".
    /// </summary>
    private static void DiffBuffer(float[,] baseBuf, float[,] newBuf, ProgressReporter prog, int numPrinted)
    {
      if (numPrinted < 0) numPrinted = int.MaxValue;

      int numMismatch = 0;
      for (int i = 0; i < baseBuf.GetLength(0); i++)
      {
        for (int j = 0; j < baseBuf.GetLength(1); j++)
        {
          float valBase = baseBuf[i, j];
          float valNew = newBuf[i, j];
          if (valBase != valNew)
          {
            if (float.IsNaN(valBase) && float.IsNaN(valNew)) continue;

            numMismatch++;
            if (numMismatch <= numPrinted)
              prog.ReportMessage("</> Dataset[" + i + "," + j + "] " + valBase + " [Base] vs " + valNew + " [New]", MessageType.ConsoleLogOnly);
          }
        }
      }
      if (numMismatch > numPrinted) prog.ReportMessage("</> ... and " + (numMismatch - numPrinted) + " more.", MessageType.ConsoleLogOnly);
    }

    /// <summary>
    /// Same logic as the float overload, with double's NaN handling.
    /// </summary>
    private static void DiffBuffer(double[] baseBuf, double[] newBuf, ProgressReporter prog, int numPrinted, string header = null)
    {
      if (numPrinted < 0) numPrinted = int.MaxValue;
      if (string.IsNullOrEmpty(header)) header = "Dataset";

      int numMismatch = 0;
      for (int i = 0; i < baseBuf.Length; i++)
      {
        double valBase = baseBuf[i];
        double valNew = newBuf[i];
        if (valBase != valNew)
        {
          if (double.IsNaN(valBase) && double.IsNaN(valNew)) continue;

          numMismatch++;
          if (numMismatch <= numPrinted)
            prog.ReportMessage("</> " + header + "[" + i + "] " + valBase + " [Base] vs " + valNew + " [New]", MessageType.ConsoleLogOnly);
        }
      }
      if (numMismatch > numPrinted) prog.ReportMessage("</> ... and " + (numMismatch - numPrinted) + " more.", MessageType.ConsoleLogOnly);
    }

    /// <summary>
    /// Rank-2 double comparison, labelled "Dataset[i,j]", with pairs of NaNs treated as equal.
    /// </summary>
    private static void DiffBuffer(double[,] baseBuf, double[,] newBuf, ProgressReporter prog, int numPrinted)
    {
      if (numPrinted < 0) numPrinted = int.MaxValue;

      int numMismatch = 0;
      for (int i = 0; i < baseBuf.GetLength(0); i++)
      {
        for (int j = 0; j < baseBuf.GetLength(1); j++)
        {
          double valBase = baseBuf[i, j];
          double valNew = newBuf[i, j];
          if (valBase != valNew)
          {
            if (double.IsNaN(valBase) && double.IsNaN(valNew)) continue;

            numMismatch++;
            if (numMismatch <= numPrinted)
              prog.ReportMessage("</> Dataset[" + i + "," + j + "] " + valBase + " [Base] vs " + valNew + " [New]", MessageType.ConsoleLogOnly);
          }
        }
      }
      if (numMismatch > numPrinted) prog.ReportMessage("</> ... and " + (numMismatch - numPrinted) + " more.", MessageType.ConsoleLogOnly);
    }

    /// <summary>
    /// Integers have no NaN, so every inequality counts as a mismatch.
    /// </summary>
    private static void DiffBuffer(int[] baseBuf, int[] newBuf, ProgressReporter prog, int numPrinted, string header = null)
    {
      if (numPrinted < 0) numPrinted = int.MaxValue;
      if (string.IsNullOrEmpty(header)) header = "Dataset";

      int numMismatch = 0;
      for (int i = 0; i < baseBuf.Length; i++)
      {
        int valBase = baseBuf[i];
        int valNew = newBuf[i];
        if (valBase != valNew)
        {
          numMismatch++;
          if (numMismatch <= numPrinted)
            prog.ReportMessage("</> " + header + "[" + i + "] " + valBase + " [Base] vs " + valNew + " [New]", MessageType.ConsoleLogOnly);
        }
      }
      if (numMismatch > numPrinted) prog.ReportMessage("</> ... and " + (numMismatch - numPrinted) + " more.", MessageType.ConsoleLogOnly);
    }

    /// <summary>
    /// Rank-2 integer comparison; the printed mismatches are capped the same way as in the other
    /// overloads.
    /// </summary>
    private static void DiffBuffer(int[,] baseBuf, int[,] newBuf, ProgressReporter prog, int numPrinted)
    {
      if (numPrinted < 0) numPrinted = int.MaxValue;

      int numMismatch = 0;
      for (int i = 0; i < baseBuf.GetLength(0); i++)
      {
        for (int j = 0; j < baseBuf.GetLength(1); j++)
        {
          int valBase = baseBuf[i, j];
          int valNew = newBuf[i, j];
          if (valBase != valNew)
          {
            numMismatch++;
            if (numMismatch <= numPrinted)
              prog.ReportMessage("</> Dataset[" + i + "," + j + "] " + valBase + " [Base] vs " + valNew + " [New]", MessageType.ConsoleLogOnly);
          }
        }
      }
      if (numMismatch > numPrinted) prog.ReportMessage("</> ... and " + (numMismatch - numPrinted) + " more.", MessageType.ConsoleLogOnly);
    }

    /// <summary>
    /// String != compares values ordinally. Printed values are cut to 256 characters.
    /// </summary>
    private static void DiffBuffer(string[] baseBuf, string[] newBuf, ProgressReporter prog, int numPrinted, string header = null)
    {
      if (numPrinted < 0) numPrinted = int.MaxValue;
      if (string.IsNullOrEmpty(header)) header = "Dataset";

      int numMismatch = 0;
      for (int i = 0; i < baseBuf.Length; i++)
      {
        string valBase = baseBuf[i];
        string valNew = newBuf[i];
        if (valBase != valNew)
        {
          numMismatch++;
          if (numMismatch <= numPrinted)
          {
            string outB = valBase;
            // For example, a 300-character value prints its first 256 characters followed by "
            // (...)".
            if (outB.Length > 256) outB = valBase.Substring(0, 256) + " (...)";
            string outN = valNew;
            if (outN.Length > 256) outN = valNew.Substring(0, 256) + " (...)";
            prog.ReportMessage("</> " + header + "[" + i + "] " + outB + " [Base] vs " + outN + " [New]", MessageType.ConsoleLogOnly);
          }
        }
      }
      if (numMismatch > numPrinted) prog.ReportMessage("</> ... and " + (numMismatch - numPrinted) + " more.", MessageType.ConsoleLogOnly);
    }

    /// <summary>
    /// Only DiffCompound calls this overload, for boolean columns, so every mismatch is printed.
    /// </summary>
    private static void DiffBuffer(bool[] baseBuf, bool[] newBuf, ProgressReporter prog, int numPrinted, string header = null)
    {
      if (numPrinted < 0) numPrinted = int.MaxValue;
      if (string.IsNullOrEmpty(header)) header = "Dataset";

      int numMismatch = 0;
      for (int i = 0; i < baseBuf.Length; i++)
      {
        bool valBase = baseBuf[i];
        bool valNew = newBuf[i];
        if (valBase != valNew)
        {
          numMismatch++;
          if (numMismatch <= numPrinted) prog.ReportMessage("</> " + header + "[" + i + "] " + valBase + " [Base] vs " + valNew + " [New]", MessageType.ConsoleLogOnly);
        }
      }
      if (numMismatch > numPrinted) prog.ReportMessage("</> ... and " + (numMismatch - numPrinted) + " more.", MessageType.ConsoleLogOnly);
    }

    /// <summary>
    /// Compares the column names of two compound datasets, then compares each shared column by
    /// value. Columns are located by name with a linear FirstOrDefault search, and every mismatch
    /// is printed, labelled with the column name.
    /// </summary>
    private static void DiffCompound(Dictionary<CompoundFieldDefinition, Array> cfdBase, Dictionary<CompoundFieldDefinition, Array> cfdNew, ProgressReporter prog)
    {
      List<string> cfdNamesBase = cfdBase.Keys.Select(f => f.Name).ToList();
      List<string> cfdNamesNew = cfdNew.Keys.Select(f => f.Name).ToList();

      DiffPrintBoth(cfdNamesBase, cfdNamesNew, "Columns", out var commonElements, prog);
      for (int i = 0; i < commonElements.Count; i++)
      {
        string cName = commonElements[i];
        var aaBase = cfdBase.FirstOrDefault((cfd) => cfd.Key.Name == cName);
        var aaNew = cfdNew.FirstOrDefault((cfd) => cfd.Key.Name == cName);

        // Columns whose types differ are reported, and their values are not compared.
        if (aaBase.Key.Type != aaNew.Key.Type)
        {
          prog.ReportMessage("Column types differ: " + aaBase.Key.Type.ToString() + " [BASE] vs " + aaNew.Key.Type.ToString() + " [NEW]", MessageType.ConsoleLogOnly);
          continue;
        }
        else if (aaBase.Key.Type == typeof(float))
        {
          // The as cast yields null when the stored array is not exactly float[].
          float[] bufBase = aaBase.Value as float[];
          float[] bufNew = aaNew.Value as float[];
          DiffBuffer(bufBase, bufNew, prog, -1, aaBase.Key.Name);
        }
        else if (aaBase.Key.Type == typeof(double))
        {
          double[] bufBase = aaBase.Value as double[];
          double[] bufNew = aaNew.Value as double[];
          DiffBuffer(bufBase, bufNew, prog, -1, aaBase.Key.Name);
        }
        else if (aaBase.Key.Type == typeof(int))
        {
          int[] bufBase = aaBase.Value as int[];
          int[] bufNew = aaNew.Value as int[];
          DiffBuffer(bufBase, bufNew, prog, -1, aaBase.Key.Name);
        }
        else if (aaBase.Key.Type == typeof(string))
        {
          string[] bufBase = aaBase.Value as string[];
          string[] bufNew = aaNew.Value as string[];
          DiffBuffer(bufBase, bufNew, prog, -1, aaBase.Key.Name);
        }
        else if (aaBase.Key.Type == typeof(bool))
        {
          bool[] bufBase = aaBase.Value as bool[];
          bool[] bufNew = aaNew.Value as bool[];
          DiffBuffer(bufBase, bufNew, prog, -1, aaBase.Key.Name);
        }
        else prog.ReportMessage("Diff not implemented for column of type " + aaBase.Key.Type.ToString(), MessageType.ConsoleLogOnly);
      }
    }

    #endregion Compare implementations

    /// <summary>
    /// Opens the base and compare files for reading and a writer on outputFilename, and reads the
    /// root-level group names of both files. All three are disposed when the method returns.
    /// </summary>
    public static void MakeDiff(string baseFilename, string compareFilename, string outputFilename)
    {
      using (H5Reader hrBase = new H5Reader(baseFilename))
      {
        using (H5Reader hrCompare = new H5Reader(compareFilename))
        {
          using (H5Writer hw = new H5Writer(outputFilename))
          {
            const string rootPath = "/";

            var groupsBase = hrBase.GetFullyQualifiedGroupNames(rootPath);
            var groupsCompare = hrCompare.GetFullyQualifiedGroupNames(rootPath);


          }
        }
      }
    }

    private static void Recurse() { }

    #endregion Private Methods
  }
}
