/*
 * Writes a counted loop header into a CodeManager, as C# or VB depending on its Language, and
 * opens a clause for the body. The clause closes when the object is disposed, so a using block
 * marks the loop's extent.
 */
using System;

namespace Utility.Systems.CodeGeneration
{
    public class AddForLoop : IDisposable
    {
        CodeManager _cm = null;
        /// <summary>
        /// Turns a start and a count into inclusive bounds: start 2 and count 3 give 2 to 4, and a
        /// count of 0 gives an end one below the start.
        /// </summary>
        public AddForLoop(CodeManager cm, string indexVariableName, int start, int count) : this(cm, indexVariableName, start.ToString(), (start + count -1).ToString())
        {
        }
        public AddForLoop(CodeManager cm, string indexVariableName, string startLoopInclusive, string endLoopInclusive)
        {
            _cm = cm;
            if(_cm.Language == Language.CSharp)
            {
                _cm.Append("for(int " + indexVariableName + " = " + startLoopInclusive + "; " + indexVariableName + " <= " + endLoopInclusive + "; " + indexVariableName + "++)");
            }
            else
            {
                _cm.Append("For " + indexVariableName + " as Integer = " + startLoopInclusive + " to " + endLoopInclusive);
            }
            _cm.BeginClause();
        }

        public void Dispose()
        {
            _cm.EndClause("Next");
        }
    }


}
