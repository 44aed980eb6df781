/*
 * Turns source text into a callable tile function. Compile hands the code to Processor.CompileTo
 * and binds the method it finds to ProcessTileAction. Compile returns null both when there are
 * compile errors and when the method lookup fails, so callers must check the result, not only
 * errors.
 */
using System;
using Utility.Systems;

namespace Utility.RasterOperations
{
  public static class TileProcessor
  {
    #region public API

    public delegate Single[] ProcessTileAction(System.Collections.Generic.List<Single[]> tiles);

    public static ProcessTileAction Compile(Language lang, string code, out System.CodeDom.Compiler.CompilerErrorCollection errors)
    {
      System.Diagnostics.Stopwatch m_theStopWatch = System.Diagnostics.Stopwatch.StartNew();
      ProcessTileAction compiledTile = CompileCode1DTilesNew(lang, code, out errors);
      m_theStopWatch.Stop();
      if (errors.Count != 0)
        return null;
      return compiledTile;
    }

    #endregion

    #region private routines

    private static ProcessTileAction CompileCode1DTilesNew(Language lang, string code, out System.CodeDom.Compiler.CompilerErrorCollection errors)
    {
      Type myType = null;
      System.Reflection.MethodInfo info = null;
      if (Processor.CompileTo(lang, code, ref myType, ref info, out errors))
      {
        // CreateDelegate needs the method to be static, take a List<float[]> and return float[],
        // as the multi-raster templates generate. Any other signature makes it throw
        // ArgumentException.
        return (ProcessTileAction) Delegate.CreateDelegate(typeof(ProcessTileAction), info);
      }
      return null;
    }

    private static System.Threading.ThreadLocal<T[]> GetThreadlocal<T>(int size)
    {
      return new System.Threading.ThreadLocal<T[]>(() => new T[size]);
    }

    #endregion
  }
}
