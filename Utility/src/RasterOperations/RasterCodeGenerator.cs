/*
 * Generates editable sample source for raster tile processing in C# or VB. Each template is split
 * into a fixed prefix, a user-editable body and a fixed postfix. Joined together, they form a
 * static class whose method takes a list of float tiles and returns one output tile, running the
 * body once per cell index. Processor uses the public name fields to find that method after
 * compiling. The #BEGINSCRIPT and #ENDSCRIPT comment markers bracket the editable body in the
 * joined text.
 */
using System;
using System.Collections.Generic;
using Utility.Extensions;

namespace Utility.RasterOperations
{
  public static class RasterCodeGenerator
  {
    #region public reusable routines

    /// <summary>
    /// QualifiedClassName is computed once from Namespace and ClassName when the class initialises,
    /// so assigning those fields later does not change it. The VB multi-raster template writes the
    /// same names literally.
    /// </summary>
    public static string Namespace = "RasterCode";
    public static string ClassName = "Processor";
    public static string FunctionName = "ProcessTile";
    public static string QualifiedClassName = Namespace + "." + ClassName;

    /// <summary>
    /// Prefixes text with the language's line comment marker, so "x" becomes "//x" in C# or "'x" in
    /// VB. Any other language throws NotImplementedException.
    /// </summary>
    public static string MakeComment(Systems.Language language, string text)
    {
      switch (language)
      {
        case Systems.Language.CSharp:
          return "//" + text;
        case Systems.Language.VB:
          return "'" + text;
      }

      throw new NotImplementedException();
    }

    /// <summary>
    /// Fills all three out parameters from the language's multi-raster template. variableNames is
    /// used only when it has one name per description; otherwise r1, r2 and so on are generated.
    /// </summary>
    public static void GenerateMultiRasterCode(Systems.Language language, IList<string> tileSourceDescriptions, out string prefixCode, out string userCode, out string postfixCode, IList<string> variableNames = null)
    {
      switch (language)
      {
        case Systems.Language.CSharp:
          SampleCodeTilesMultiRasterCSharp(tileSourceDescriptions, out prefixCode, out userCode, out postfixCode, variableNames);
          break;
        case Systems.Language.VB:
          SampleCodeTilesMultiRasterVB(tileSourceDescriptions, out prefixCode, out userCode, out postfixCode, variableNames);
          break;

        default:
          throw new NotImplementedException();
      }
    }
    #endregion

    #region private routines

    private static void SampleCodeTilesSimpleCSharp(string fn1, string fn2, out string prefix, out string userCode, out string postfix)
    {
      string nl = Environment.NewLine;
      prefix = "using System;" + nl +
               "namespace RasterCode" + nl +
               "{" + nl +
               "  public static class Processor" + nl +
               "  {" + nl +
               "    public static float[] ProcessTile(float[] tile1, float[] tile2)" + nl +
               "    {" + nl +
               "      const float NoData = -9999.0f;" + nl +
               "      if(tile1 == null || tile2 == null || tile1.Length != tile2.Length)" + nl +
               "        throw new ArgumentException(\"Tile1 should be the same dimensions as Tile2.\");" + nl + nl +
               "        int length = tile1.Length;" + nl +
               "        float[] returnArray = new float[length];" + nl +
               "        for(int i = 0; i < length; i++)" + nl +
               "        {" + nl +
               "          float c1 = tile1[i];" + nl +
               "          float c2 = tile2[i];" + nl +
               "          float Output;" + nl;

      userCode = "/********************************************************************" + nl +
                 " * 'c1' is the cell value from '" + fn1 + "'" + nl +
                 " * 'c2' is the cell value from '" + fn2 + "'" + nl +
                 " * 'Output' is the desired output value." + nl +
                 " *                      TODO: Write your code below!" + nl +
                 " ********************************************************************/" + nl + nl +
                 "if(c1 == NoData || c2 == NoData)" + nl +
                 "  Output = NoData;" + nl +
                 "else" + nl +
                 "  Output = c1 - c2; " + nl;

      postfix = "        returnArray[i] = Output;" + nl +
                "      }" + nl +
                "      return returnArray;" + nl +
                "    } // End function" + nl +
                "  } // End class" + nl +
                "} // End namespace";
    }

    private static void SampleCodeTilesSimpleVB(string fn1, string fn2, out string prefix, out string code, out string postfix)
    {
      string nl = Environment.NewLine;
      prefix = "Imports System" + nl +
               nl +
               "Namespace RasterCode" + nl +
               "  Public Class Processor" + nl +
               "    Public Shared Function ProcessTile(tile1 as Single(), tile2 as Single()) as Single()" + nl +
               "      Const NoData as Single = -9999.0" + nl +
               "      If tile1 is Nothing OrElse tile2 is Nothing OrElse tile1.Length <> tile2.Length Then" + nl +
               "        Throw new ArgumentException(\"Tile1 should be the same dimensions as Tile2.\")" + nl + "      End If" + nl +
               "        Dim length as Integer = tile1.Length" + nl +
               "        Dim returnArray(length - 1) as Single" + nl +
               "        For i as Integer = 0 to length - 1" + nl +
               "          Dim c1 as Single = tile1(i)" + nl +
               "          Dim c2 as Single = tile2(i)" + nl +
               "          Dim Output as Single = NoData" + nl;

      code = "' ---------------------------------------------------------------------" + nl +
             " ' \"c1\" is the cell value from \"" + fn1 + "\"" + nl +
             " ' \"c2\" is the cell value from \"" + fn2 + "\"" + nl +
             " ' \"Output\" is the desired output value." + nl +
             " '                      TODO: Write your code below!" + nl +
             " ' ---------------------------------------------------------------------" + nl + nl +
             "If c1 = NoData OrElse c2 = NoData Then" + nl +
             "  Output = NoData" + nl +
             "Else" + nl +
             "  Output = c1 - c2" + nl +
             "End If" + nl;

      postfix = "        returnArray(i) = Output" + nl +
                "      Next" + nl +
                "      return returnArray" + nl +
                "    End Function" + nl +
                "  End Class" + nl +
                "End Namespace";
    }

    private static void SampleCodeTilesMultiRasterCSharp(IList<string> tileSourceDescriptions, out string prefix, out string code, out string postfix, IList<string> variableNames = null)
    {
      // A missing or mismatched list is replaced, so two descriptions passed with three names give
      // r1 and r2.
      if (variableNames == null || variableNames.Count != tileSourceDescriptions.Count)
      {
        variableNames = GenerateVariableNames(tileSourceDescriptions);
      }
      string nl = Environment.NewLine;
      // The generated method takes the output length from the first tile and reads index i of
      // every tile, so each input must be at least that long. NoData is the -9999 value the
      // default body tests against.
      prefix = "using System;" + nl +
               "using System.Linq;" +nl +
               "using System.Collections.Generic;" +nl+
               nl +
               "namespace " + Namespace + nl +
               "{" + nl +
               "  public static class " + ClassName + nl +
               "  {" + nl +
               "    public static float[] " + FunctionName + "(List<float[]> inputTiles)" + nl +
               "    {" + nl +
               "      const float NoData = -9999.0f;" + nl +
               "      for(int i = 0; i < inputTiles.Count - 1; i++)" + nl +
               "      {" + nl +
               "        if(inputTiles[i] == null)" + nl +
               "          throw new ArgumentException(\"Null Tile.\");" + nl +
               "      }" + nl +
               "      int length = inputTiles.First().Length;" + nl +
               "      float[] returnArray = new float[length];" + nl +
               "      for(int i = 0; i < length; i++)" + nl +
               "      {" + nl;
      // Declares one float local per input inside the cell loop, named from variableNames and
      // bound to that tile's value at the current index, for example "float r2 =
      // inputTiles[1][i];".
      for (int i = 0; i < tileSourceDescriptions.Count; i++)
      {
        prefix += "        float " + variableNames[i] + " = inputTiles[" + i + "][i];" + nl;
      }
      prefix += "        float Output;" + nl;
      prefix += nl;
      // This marker comment ends the fixed prefix, and the editable body follows it.
      prefix += "// #BEGINSCRIPT:" + nl;

      code = "/********************************************************************" + nl;
      code += " * #VARIABLES:" + nl;
      for (int i = 0; i < tileSourceDescriptions.Count; i++)
      {
        // Descriptions appear only inside this comment block, so they need not be valid
        // identifiers. Variable names, by contrast, are pasted into the code verbatim and must be.
        code += " * " + variableNames[i].InSingleQuotes() + " is the cell value from " + tileSourceDescriptions[i].InSingleQuotes() + nl;
      }
      code += " * 'Output' is the desired output value." + nl +
              " *****              Write/Modify the code below!               ******" + nl +
              " ***** Use the View Code button to see the full/compiled code. ******" + nl +
              " ********************************************************************/" + nl + nl;
      // The default body gives NoData if any input is NoData, and otherwise subtracts the inputs
      // left to right. For r1, r2 and r3 this is "if(r1 == NoData || r2 == NoData || r3 ==
      // NoData)" followed by "Output = r1 - r2 - r3;". A single input r1 gives "Output = r1;".
      code += "if(" + string.Join(" == NoData || ", variableNames) + " == NoData)" + nl +
              "  Output = NoData;" + nl +
              "else" + nl +
              "  Output = ";
      code += string.Join(" - ", variableNames) + ";" + nl + nl;

      // The closing marker starts the postfix, which stores Output for the cell and closes the
      // loop, method, class and namespace.
      postfix = "// #ENDSCRIPT:" + nl + nl +
                "        returnArray[i] = Output;" + nl +
                "      }" + nl +
                "      return returnArray;" + nl +
                "    } // End function" + nl +
                "  } // End class" + nl +
                "} // End namespace";
    }

    private static void SampleCodeTilesMultiRasterVB(IList<string> tileSourceDescriptions, out string prefix, out string code, out string postfix, IList<string> variableNames = null)
    {
      if (variableNames == null || variableNames.Count != tileSourceDescriptions.Count)
      {
        variableNames = GenerateVariableNames(tileSourceDescriptions);
      }
      string nl = Environment.NewLine;
      // The VB method checks, before its cell loop, that every tile is non-null and exactly as
      // long as the first, and throws ArgumentException otherwise.
      prefix = "Imports System" + nl +
               "Imports System.Linq" + nl +
               "Imports System.Collections.Generic" + nl +
               nl +
               "Namespace RasterCode" + nl +
               "  Public Class Processor" + nl +
               "    Public Shared Function ProcessTile(inputTiles As List(of Single())) As Single()" + nl +
               "      Const NoData As Single = -9999.0" + nl +
               "      Dim length As Integer = inputTiles.First().Length" + nl +
               "      For Each tile As Single() In inputTiles" + nl +
               "        If tile Is Nothing OrElse tile.Length <> length Then Throw New ArgumentException(\"Tile has invalid dimensions.\")" + nl + "      Next" + nl + nl +
               "      Dim returnArray(length - 1) as Single" + nl +
               "      For i as Integer = 0 to length - 1" + nl;

      for (int i = 0; i < tileSourceDescriptions.Count; i++)
      {
        // Uses VB indexing, for example "Dim r2 As Single = inputTiles(1)(i)". Output starts as
        // NoData.
        prefix += "        Dim " + variableNames[i] + " As Single = inputTiles(" + i + ")(i)" + nl;
      }
      prefix += "        Dim Output As Single = NoData" + nl;
      prefix += nl;
      prefix += "' #BEGINSCRIPT:" + nl;

      code = "' ---------------------------------------------------------------------" + nl;
      code += " ' #VARIABLES:" + nl;
      for (int i = 0; i < tileSourceDescriptions.Count; i++)
      {
        code += " ' " + variableNames[i].InSingleQuotes() + " is the cell value from " + tileSourceDescriptions[i].InSingleQuotes() + nl;
      }
      code += " ' 'Output' is the desired output value." + nl +
              " '*****              Write/Modify the code below!               ******" + nl +
              " '***** Use the View Code button to see the full/compiled code. ******" + nl +
              " ' ---------------------------------------------------------------------" + nl + nl;
      // Applies the same default rule in VB syntax, for example "If r1 = NoData OrElse r2 = NoData
      // Then" and "Output = r1 - r2", closed by End If.
      code += "If " + string.Join(" = NoData OrElse ", variableNames) + " = NoData Then" + nl;
      code += "  Output = NoData" + nl +
              "Else" + nl +
              "  Output = ";
      code += string.Join(" - ", variableNames) + nl +
              "End If" + nl + nl;

      postfix = "' #ENDSCRIPT:" + nl + nl +
                "        returnArray(i) = Output" + nl +
                "      Next" + nl +nl +
                "      return returnArray" + nl +
                "    End Function" + nl +
                "  End Class" + nl +
                "End Namespace";
    }

    /// <summary>
    /// Produces one-based names r1, r2 and so on, one per description; the descriptions' text
    /// itself is not used.
    /// </summary>
    private static List<string> GenerateVariableNames(IList<string> tileSourceDescriptions)
    {
      var vars = new System.Collections.Generic.List<string>();
      for (int i = 0; i < tileSourceDescriptions.Count; i++)
      {
        vars.Add("r" + (i + 1));
      }
      return vars;
    }

    private static void SampleCodeCellByCell(out string prefix, out string code, out string postfix)
    {
      string nl = Environment.NewLine;
      prefix = "using System;" + nl +
               "namespace RasterCode" + nl +
               "{" + nl +
               "  public static class Processor" + nl +
               "  {" + nl +
               "    public static float ProcessTile(float c1, float c2)" + nl +
               @"    {" + nl +
               @"      const float NoData = -9999.0f;" + nl;

      postfix = "    }" + nl +
                "  }" + nl +
                "}";

      code = "// Sample code formatting..." + nl +
             "  if(c1 == NoData || c2 == NoData)" + nl +
             "    return NoData;" + nl +
             "  else" + nl +
             "    return c1 * c2; " + nl;
    }
    #endregion
  }
}
