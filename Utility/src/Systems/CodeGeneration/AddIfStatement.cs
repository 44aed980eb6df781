/*
 * Builds an if header from a list of comparisons in C# or VB syntax and opens its clause. MakeElse
 * switches to an else block partway through, and Dispose closes the whole statement.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Systems.CodeGeneration
{
    public class AddIfStatement : IDisposable
    {
        CodeManager _cm = null;
        public AddIfStatement(CodeManager cm, List<IVariableComparison> comparisons, BinaryOperator op)
        {
            _cm = cm;
            _cm.Append(CodeBuilder.ToLang(KeywordExtras.If, _cm.Language));
            if(_cm.Language == Language.CSharp)
                _cm.Append("(");
            else
                _cm.Append(" ");
            // The operator goes only between items, so comparisons A and B with op give "A op B",
            // and a single comparison gets no operator.
            for(int n = 0; n < comparisons.Count; n++)
            {
                _cm.Append(comparisons[n].ToLang(_cm.Language));
                if (n != comparisons.Count - 1)
                    _cm.Append(" " + CodeBuilder.ToLang(op, _cm.Language) + " ");
            }
            if(_cm.Language == Language.CSharp)
                _cm.Append(")");
            else
                _cm.Append(" Then");


            _cm.BeginClause();
            
        }

        /// <summary>
        /// Closes the if branch with empty closing text before writing Else and opening a new
        /// clause, so call it only inside the using block.
        /// </summary>
        public void MakeElse()
        {
            _cm.EndClause("");
            _cm.Append(CodeBuilder.ToLang(KeywordExtras.Else, _cm.Language));
            _cm.BeginClause();
        }

        public void Dispose()
        {
            _cm.EndClause("End If");
        }

        private void IdentifyOneLineIf()
        {
        }
    }


}
