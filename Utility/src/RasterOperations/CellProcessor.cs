/*
 * Compiles source text in a chosen language through Processor.CompileTo and binds the returned
 * method to a two-float cell delegate.
 */
using System;
using System.Reflection;
using System.CodeDom;
using System.CodeDom.Compiler;

namespace Utility.RasterOperations
{
   public class CellProcessor
   {
      public delegate float ProcessCell(float cell1, float cell2);

      private static ProcessCell CompileCodeCellByCellNew(Systems.Language lang, string code, out CompilerErrorCollection errors)
      {
         Type tempType = null;
         MethodInfo tempMethod = null;
         // A failed compile returns null with the diagnostics in errors.
         if (!Processor.CompileTo(lang, code, ref tempType, ref tempMethod, out errors))
            return null;
         return (ProcessCell)(Delegate.CreateDelegate(typeof(ProcessCell), tempMethod));
      }
   }
}
