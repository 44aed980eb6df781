using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Reflection;

namespace Utility.Systems
{
    /// <summary>
    /// Provides methods to compile code.
    /// </summary>
    public static class CompilerAssist
    {
        /// <summary>
        /// Returns a compiled C# assembly from C# code.
        /// </summary>
        /// <param name="classCode"></param>
        /// <returns></returns>
        public static Assembly GetAssemblyCSharp(string classCode, string[] requiredAssemblies, out CompilerResults results)
        {
            // The CompilerVersion option selects the v4.0 compiler that the CodeDOM provider uses.
            return GetAssemblyInternal(new Microsoft.CSharp.CSharpCodeProvider(new Dictionary<string, string> { { "CompilerVersion", "v4.0" } }), classCode, requiredAssemblies, out results);
        }

        /// <summary>
        /// Returns a compiled VB assembly from VB code.
        /// </summary>
        /// <param name="classCode"></param>
        /// <returns></returns>
        public static Assembly GetAssemblyVB(string classCode, string[] requiredAssemblies, out CompilerResults results)
        {
            return GetAssemblyInternal(new Microsoft.VisualBasic.VBCodeProvider(new Dictionary<string, string> { { "CompilerVersion", "v4.0" } }), classCode, requiredAssemblies, out results);
        }

        /// <summary>
        /// Compiles the code in memory into a library. On any compiler error it returns null and
        /// leaves the diagnostics in results. The results are set in every case, so callers can
        /// inspect them even when no assembly is produced.
        /// </summary>
        private static Assembly GetAssemblyInternal(CodeDomProvider provider, string classCode, string[] requiredAssemblies, out CompilerResults results)
        {
            CompilerParameters param = new CompilerParameters()
            {
                GenerateExecutable = false,
                GenerateInMemory = true,
                WarningLevel = 3,
                CompilerOptions = "/optimize",
                TreatWarningsAsErrors = false
            };

            // System and System.Core are always referenced, so generated code can use LINQ without
            // the caller listing it. requiredAssemblies must not be null.
            param.ReferencedAssemblies.Add("System.dll");
            param.ReferencedAssemblies.Add("System.Core.dll");

            foreach (string t in requiredAssemblies)
                param.ReferencedAssemblies.Add(t);

            results = provider.CompileAssemblyFromSource(param, classCode);

            // Warnings also count in Errors, so any warning at or above level 3 also causes null
            // to be returned.
            if (results.Errors.Count != 0)
                return null;
            else
                return results.CompiledAssembly;
        }

        /// <summary>
        /// Tries to compile the code to see if it we be complied.
        /// </summary>
        /// <param name="code"></param>
        /// <param name="lang"></param>
        /// <param name="errors"></param>
        /// <param name="asm"></param>
        /// <returns></returns>
        public static bool TryCompile(string code, Language lang, out CompilerErrorCollection errors, out Assembly asm)
        {
            // No extra references are passed, so the code may only use System and System.Core.
            string[] extraAsms = new string[] { };
            CompilerResults res = null;
            if (lang == Language.VB)
                asm = GetAssemblyVB(code, extraAsms, out res);
            else if (lang == Language.CSharp)
                asm = GetAssemblyCSharp(code, extraAsms, out res);
            else
                throw new NotSupportedException();
            // Errors includes warnings, so false can also mean the code produced only warnings;
            // asm is null in that case.
            errors = res.Errors;
            if (errors.Count == 0)
                return true;
            else
                return false;
        }
        /// <summary>
        /// Tries to find a function with a matching name in an assembly.
        /// </summary>
        /// <param name="asm"></param>
        /// <param name="qualifiedClassName"></param>
        /// <param name="methodName"></param>
        /// <param name="myType"></param>
        /// <param name="info"></param>
        /// <returns></returns>
        public static bool TryFindMethod(Assembly asm, string qualifiedClassName, string methodName, ref Type myType, ref MethodInfo info)
        {
            // On failure myType and info may already hold partial results from the earlier
            // lookups, so check the return value before using them.
            if (asm == null)
                return false;
            myType = asm.GetType(qualifiedClassName);
            if (myType == null)
                return false;
            // GetMethod with only a name finds public methods and throws AmbiguousMatchException
            // if the name is overloaded.
            info = myType.GetMethod(methodName);
            if (info == null)
                return false;
            return true;

        }

        public static void MakeSafe(Assembly asm)
        {
        }
    }
}
