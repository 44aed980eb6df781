/*
 * Compiles source text in the given language through CompilerAssist. If there are no errors, it
 * looks up RasterCodeGenerator's class and function names in the resulting assembly, passing
 * myType and info by reference, and returns whether that lookup succeeded.
 */
using System.CodeDom.Compiler;
using System.Reflection;
using Utility.Systems;

namespace Utility.RasterOperations
{
  internal static class Processor
  {
    public static bool CompileTo(Language lang, string code, ref System.Type myType, ref System.Reflection.MethodInfo info, out CompilerErrorCollection errors)
    {
      Assembly assem = null;
      CompilerAssist.TryCompile(code, lang, out errors, out assem);

      if (errors.Count != 0)
        return false;

      return CompilerAssist.TryFindMethod(assem, RasterCodeGenerator.QualifiedClassName, RasterCodeGenerator.FunctionName, ref myType, ref info);
    }
  }
}
