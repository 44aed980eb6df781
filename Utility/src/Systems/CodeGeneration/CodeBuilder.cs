/*
 * Extension methods translate the code-generation enums, covering operators, access and instance
 * modifiers, primitive types and keywords, into C# or VB text, and each ToLang overload picks the
 * ToCS or ToVB form by Language. Every mapping returns an empty string for a value or language it
 * has no case for, so unmatched input yields blank text rather than an exception. The nested
 * CSharp class builds larger C# fragments, such as if conditions, from these pieces.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Utility.Extensions;

namespace Utility.Systems.CodeGeneration
{

   public static class CodeBuilder
   {

      #region OPERATORS
      /// <summary>
      /// AND and OR become the short-circuit operators, so generated conditions stop at the first
      /// deciding clause.
      /// </summary>
      public static string ToCS(this BinaryOperator op)
      {
         switch (op)
         {
            case BinaryOperator.AND:
               return "&&";
            case BinaryOperator.OR:
               return "||";
            default:
               return "";
         }
      }
      /// <summary>
      /// AndAlso and OrElse are VB's short-circuit forms; plain And and Or would evaluate both
      /// sides.
      /// </summary>
      public static string ToVB(this BinaryOperator op)
      {
         switch (op)
         {
            case BinaryOperator.AND:
               return "AndAlso";
            case BinaryOperator.OR:
               return "OrElse";
            default:
               return "";
         }
      }
      /// <summary>
      /// Languages other than CSharp and VB yield an empty string; every ToLang below dispatches
      /// the same way.
      /// </summary>
      public static string ToLang(this BinaryOperator mod, Language lang)
      {
         switch (lang)
         {
            case Language.CSharp:
               return mod.ToCS();
            case Language.VB:
               return mod.ToVB();
            default:
               return "";
         }
      }

      /// <summary>
      /// Returns the bare symbol; spacing around it is left to the caller, as VariableComparison
      /// adds it.
      /// </summary>
      public static string ToCS(this ComparisonOperator op)
      {
         switch (op)
         {
            case ComparisonOperator.EQ: return "==";
            case ComparisonOperator.NEQ: return "!=";
            case ComparisonOperator.GT: return ">";
            case ComparisonOperator.GTE: return ">=";
            case ComparisonOperator.LT: return "<";
            case ComparisonOperator.LTE: return "<=";
            default: return "";
         }
      }
      /// <summary>
      /// VB tests equality with a single "=" and inequality with "&lt;&gt;"; the ordering operators
      /// are spelled alike in both languages.
      /// </summary>
      public static string ToVB(this ComparisonOperator op)
      {
         switch (op)
         {
            case ComparisonOperator.EQ: return "=";
            case ComparisonOperator.NEQ: return "<>";
            case ComparisonOperator.GT: return ">";
            case ComparisonOperator.GTE: return ">=";
            case ComparisonOperator.LT: return "<";
            case ComparisonOperator.LTE: return "<=";
            default: return "";
         }
      }
      public static string ToLang(this ComparisonOperator mod, Language lang)
      {
         switch (lang)
         {
            case Language.CSharp:
               return mod.ToCS();
            case Language.VB:
               return mod.ToVB();
            default:
               return "";
         }
      }

      /// <summary>
      /// Only Public, Protected and Private have cases; any other value gives an empty string.
      /// </summary>
      public static string ToCS(this AccessModifier op)
      {
         switch (op)
         {
            case AccessModifier.Public:
               return "public";
            case AccessModifier.Protected:
               return "protected";
            case AccessModifier.Private:
               return "private";
            default:
               return "";
         }
      }
      /// <summary>
      /// Capitalized as VB code conventionally writes them; VB itself ignores keyword case.
      /// </summary>
      public static string ToVB(this AccessModifier op)
      {
         switch (op)
         {
            case AccessModifier.Public:
               return "Public";
            case AccessModifier.Protected:
               return "Protected";
            case AccessModifier.Private:
               return "Private";
            default:
               return "";
         }
      }
      public static string ToLang(this AccessModifier mod, Language lang)
      {
         switch (lang)
         {
            case Language.CSharp:
               return mod.ToCS();
            case Language.VB:
               return mod.ToVB();
            default:
               return "";
         }
      }

      /// <summary>
      /// None yields an empty string, like an unknown value, so no modifier keyword is emitted.
      /// </summary>
      public static string ToCS(this InstanceModifier op)
      {
         switch (op)
         {
            case InstanceModifier.None:
               return "";
            case InstanceModifier.Static:
               return "static";
            case InstanceModifier.Constant:
               return "const";
            default:
               return "";
         }
      }
      /// <summary>
      /// Static is spelled Shared in VB and Constant is Const.
      /// </summary>
      public static string ToVB(this InstanceModifier op)
      {
         switch (op)
         {
            case InstanceModifier.None:
               return "";
            case InstanceModifier.Static:
               return "Shared";
            case InstanceModifier.Constant:
               return "Const";
            default:
               return "";
         }
      }
      public static string ToLang(this InstanceModifier mod, Language lang)
      {
         switch (lang)
         {
            case Language.CSharp:
               return mod.ToCS();
            case Language.VB:
               return mod.ToVB();
            default:
               return "";
         }
      }


      /// <summary>
      /// Returns C# keyword aliases, including void for return types.
      /// </summary>
      public static string ToCS(this Types op)
      {
         switch (op)
         {
            case Types.Boolean: return "bool";
            case Types.String: return "string";
            case Types.Int: return "int";
            case Types.Long: return "long";
            case Types.Float: return "float";
            case Types.Double: return "double";
            case Types.Void: return "void";
            default: return "";
         }
      }
      /// <summary>
      /// Void has no case here and yields an empty string; Float maps to Single and Int to Integer.
      /// </summary>
      public static string ToVB(this Types op)
      {
         switch (op)
         {
            case Types.Boolean: return "Boolean";
            case Types.String: return "String";
            case Types.Int: return "Integer";
            case Types.Long: return "Long";
            case Types.Float: return "Single";
            case Types.Double: return "Double";
            default: return "";
         }
      }
      public static string ToLang(this Types mod, Language lang)
      {
         switch (lang)
         {
            case Language.CSharp:
               return mod.ToCS();
            case Language.VB:
               return mod.ToVB();
            default:
               return "";
         }
      }
      /// <summary>
      /// The four arithmetic symbols are the same in C# and VB, so this and ToVB return identical
      /// text.
      /// </summary>
      public static string ToCS(this MathOperator op)
      {
         switch (op)
         {
            case MathOperator.Multiply:   return "*";
            case MathOperator.Add:        return "+";
            case MathOperator.Subtract:   return "-";
            case MathOperator.Divide:     return "/";
            default: return "";
         }
      }
      public static string ToVB(this MathOperator op)
      {
         switch (op)
         {
            case MathOperator.Multiply: return "*";
            case MathOperator.Add: return "+";
            case MathOperator.Subtract: return "-";
            case MathOperator.Divide: return "/";
            default: return "";
         }
      }
      public static string ToLang(this MathOperator mod, Language lang)
      {
         switch (lang)
         {
            case Language.CSharp:
               return mod.ToCS();
            case Language.VB:
               return mod.ToVB();
            default:
               return "";
         }
      }
      /// <summary>
      /// Imports maps to using, the C# counterpart of VB's Imports.
      /// </summary>
      public static string ToCS(this KeywordExtras op)
      {
         switch (op)
         {
            case KeywordExtras.If: return "if"; 
            case KeywordExtras.Else: return "else";
            case KeywordExtras.New: return "new"; 
            case KeywordExtras.Class: return "class"; 
            case KeywordExtras.Throw: return "throw"; 
            case KeywordExtras.Imports: return "using"; 
            case KeywordExtras.Namespace: return "namespace";
            case KeywordExtras.Return: return "return";
            default: return "";
         }
      }
      /// <summary>
      /// Mirrors the C# list keyword for keyword in VB capitalization.
      /// </summary>
      public static string ToVB(this KeywordExtras op)
      {
         switch (op)
         {
            case KeywordExtras.If: return "If"; 
            case KeywordExtras.Else: return "Else";
            case KeywordExtras.New: return "New"; 
            case KeywordExtras.Class: return "Class"; 
            case KeywordExtras.Throw: return "Throw"; 
            case KeywordExtras.Imports: return "Imports"; 
            case KeywordExtras.Namespace: return "Namespace";
            case KeywordExtras.Return: return "Return";
            default: return "";
         }
      }
      public static string ToLang(this KeywordExtras mod, Language lang)
      {
         switch (lang)
         {
            case Language.CSharp:
               return mod.ToCS();
            case Language.VB:
               return mod.ToVB();
            default:
               return "";
         }
      }

      #endregion
      #region CSHARP
      /// <summary>
      /// Holds builders that always emit C# syntax; their operators come from ToCS regardless of
      /// any Language setting.
      /// </summary>
      public static class CSharp
      {
         #region If Statement
         /// <summary>
         /// Create an if statement from a list of variable names using the supplied clause for each variable (such as x => x + " == null").
         /// </summary>
         /// <param name="variables"></param>
         /// <param name="variableClause"></param>
         /// <returns></returns>
         public static string IfStatement(IList<string> variables, Func<string, string> variableClause, BinaryOperator clauseConnectionOperator)
         {
            // Writes into a fresh StringBuilder and returns its text; the overload below does the
            // work.
            var sb = new StringBuilder();
            IfStatement(sb, variables, variableClause, clauseConnectionOperator);
            return sb.ToString();
         }
         /// <summary>
         /// Writes "if(", each variable's clause joined by the operator's C# text with no spaces
         /// added, then ")". Example: {"a","b"} with x =&gt; x + " == null" and AND gives if(a ==
         /// null&amp;&amp;b == null); an empty list gives if().
         /// </summary>
         public static void IfStatement(StringBuilder sb, IList<string> variables, Func<string, string> variableClause, BinaryOperator op)
         {
            sb.Append($"if(");
            for (var i = 0; i < variables.Count; i++)
            {
               var var_name = variables[i];
               sb.Append(variableClause(var_name));
               // The operator is placed between clauses only, never after the last.
               if (i != variables.Count - 1)
               {
                  sb.Append(op.ToCS());
               }
            }
            sb.Append(")");
         }
         #endregion
         /// <summary>
         /// Concatenates count copies of beforeNum, a counter starting at 1, and afterNum. Example:
         /// ("x", ",", 3) gives x1,x2,x3, with a trailing comma; a count of zero or less gives an
         /// empty string.
         /// </summary>
         static string SmartRepeat(string beforeNum, string afterNum, int count)
         {
            var result = "";
            for (var i = 0; i < count; i++)
            {
               result += $"{beforeNum}{i + 1}{afterNum}";
            }
            return result;
         }
      }
      #endregion
   }
}
