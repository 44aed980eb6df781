/*
 * Writes one imports statement per library name, then a namespace header, and opens its clause;
 * Dispose closes it. Create it before anything that belongs inside the namespace.
 */
using System;
using System.Collections.Generic;

namespace Utility.Systems.CodeGeneration
{
    public class AddNamespace : IDisposable
    {
        CodeManager _cm = null;
        public AddNamespace(CodeManager cm, List<string> usingLibs, string nsName)
        {
            _cm = cm;
            foreach(string lib in usingLibs)
            {
                _cm.Append(CodeBuilder.ToLang(KeywordExtras.Imports, _cm.Language) + " " + lib);
                _cm.EndStatement();
            }
            _cm.Append(CodeBuilder.ToLang(KeywordExtras.Namespace, _cm.Language) + " " + nsName);
            _cm.BeginClause();
        }

        public void Dispose()
        {
            _cm.EndClause("End Namespace");
        }
    }


}
