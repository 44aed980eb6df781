/*
 * Writes indented C# or VB source text into a caller-owned StringBuilder, one statement, comment
 * or block at a time. A line-start flag makes Append and AppendLine insert the current indentation
 * only before the first text on a line, and BeginClause and EndClause, called in pairs, raise and
 * lower it by two spaces. Statement endings, comment markers and block delimiters are chosen by
 * Language.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Utility.Extensions;

namespace Utility.Systems.CodeGeneration
{
   public class CodeManager
   {
      private StringBuilder _sb;
      public int Length { get { return _sb.Length; } }
      public Language Language;
      const int TabIncrementer = 2;
      private int _tabCt;
      private string _prevTab = "";
      /// <summary>
      /// Caches the last indentation string and rebuilds it only when the level changes; its length
      /// equals the level because it is all spaces.
      /// </summary>
      private string GetTab()
      {
         if (_prevTab.Length == _tabCt)
            return _prevTab;

         var sb = new StringBuilder();
         for (var i = 0; i < _tabCt; i++)
            sb.Append(" ");
         _prevTab = sb.ToString();
         return _prevTab;
      }
      private void TabRight()
      {
         _tabCt += TabIncrementer;
      }
      private void TabLeft()
      {
         _tabCt -= TabIncrementer;
         // Clamped at zero, so an extra EndClause leaves indentation off rather than negative.
         if (_tabCt < 0)
            _tabCt = 0;
      }


      public CodeManager(StringBuilder sb, Language lang)
      {
         _sb = sb;
         this.Language = lang;
      }

      /// <summary>
      /// True while nothing has been written on the current line, so indentation is still owed.
      /// </summary>
      private bool _isNewline = true;

      public void Declare(VariableDeclaration myVar, string assignedValue = "")
      {
         var str = myVar.Declare(this.Language);
         if (!string.IsNullOrEmpty(assignedValue))
         {
            // String-typed values go through InDoubleQuotes; others are written verbatim. Example:
            // int n with "5" becomes int n = 5; in C# and Dim n as Integer = 5 in VB.
            if (myVar.Type == Types.String)
            {
               assignedValue = assignedValue.InDoubleQuotes();
            }
            str += $" = {assignedValue}";
         }
         MakeStatement(str);

      }

      public void DeclareNewArray(VariableDeclaration myVar, params int[] sizes)
      {
         MakeStatement(myVar.DeclareInitializeArray(this.Language, sizes.Select(s => $"{s}").ToList()));
      }
      public void DeclareNewArray(VariableDeclaration myVar, params string[] sizes)
      {
         MakeStatement(myVar.DeclareInitializeArray(this.Language, sizes));
      }
      public void ReturnValue(string valueToReturn)
      {
         MakeStatement($"{KeywordExtras.Return.ToLang(this.Language)} {valueToReturn}");
      }
      public void AssignVariable()
      {

      }
      public void ThrowException(string exceptionType = "Exception", string arg = "")
      {
         // A non-empty message is quoted; an empty one gives an empty argument list, e.g. throw
         // new Exception();.
         if (!string.IsNullOrEmpty(arg))
         {
            arg = arg.InDoubleQuotes();
         }
         if (this.Language == Language.CSharp)
         {
            MakeStatement($"throw new {exceptionType}({arg})");
         }
         else
         {
            MakeStatement($"Throw New {exceptionType}({arg})");
         }
      }
      public void MakeComment(string comment)
      {
         if (this.Language == Language.CSharp)
         {
            AppendLine($"// {comment}");
         }
         else
         {
            AppendLine($"' {comment}");
         }
      }
      public void MakeComment(params string[] comments)
      {
         MakeComment(comments.ToList());
      }
      public void MakeComment(IEnumerable<string> comments)
      {
         var len = comments.Max(c => c.Length) + 2;
         var sb = new StringBuilder();
         if (this.Language == Language.CSharp)
         {
            for (int i = 0; i < len; i++)
            {
               sb.Append("*");
            }
            var l0 = sb.ToString();
            AppendLine($"/{l0}");
            foreach (string c in comments)
            {
               AppendLine($"* {c}");
            }
            AppendLine($"{l0}/");
         }
         else
         {
            for (int i = 0; i < len; i++)
            {
               sb.Append("*");
            }
            var l0 = sb.ToString();
            AppendLine($"' {l0}");
            foreach (string c in comments)
            {
               AppendLine($"' {c}");
            }
            AppendLine($"' {l0}");
         }
      }
      public void MakeStatement(string statement)
      {
         Append(statement);
         EndStatement();
      }
      public void EndStatement()
      {
         if (this.Language == Language.CSharp)
         {
            AppendLine(";");
         }
         else
         {
            AppendLine();
         }
      }
      public void BeginClause()
      {
         // Ends the current line first; the C# brace is written before indenting so it sits at the
         // outer level.
         AppendLine();
         if (this.Language == Language.CSharp)
         {
            AppendLine("{");
         }
         TabRight();
      }
      public void EndClause(string vbClauseEnder)
      {
         // A partly written line is finished first so the closer gets its own line.
         if (!this._isNewline)
         {
            AppendLine();
         }
         // Unindenting before the closer lines it up with the opening; vbClauseEnder is written
         // only for VB.
         TabLeft();
         if (this.Language == Language.CSharp)
         {
            AppendLine("}");
         }
         else
         {
            AppendLine(vbClauseEnder);
         }
      }
      public void Append(string str)
      {
         if (_isNewline)
         {
            _sb.Append(this.GetTab());
            _isNewline = false;
         }
         _sb.Append(str);
      }
      /// <summary>
      /// Edits the buffer directly without touching the line-start flag.
      /// </summary>
      public void Remove(int start, int ct)
      {
         _sb.Remove(start, ct);
      }
      public void RemoveLast(int ct)
      {
         // Counts from the end of the whole buffer, including text it held before this manager
         // wrapped it.
         this.Remove(this.Length - ct, ct);
      }
      public void AppendLine()
      {
         AppendLine("");
      }
      public void AppendLine(string str)
      {
         if (_isNewline)
         {
            _sb.Append(GetTab());
         }
         _sb.AppendLine(str);
         _isNewline = true;
      }
   }
}
