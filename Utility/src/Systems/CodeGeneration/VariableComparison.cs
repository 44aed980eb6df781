/*
 * Renders a null test or a binary comparison of two expressions as C# or VB condition text; ToLang
 * treats every language other than CSharp as VB.
 */
namespace Utility.Systems.CodeGeneration
{
   public class VariableNullCheck : IVariableComparison
   {
      public string VariableName;
      public VariableNullCheck(string varName)
      {
         VariableName = varName;
      }

      public string ToLang(Language lang)
      {
         return (lang == Language.CSharp) ? ToCS() : ToVB();
      }
      public string ToCS()
      {
         return $"{VariableName} == null";
      }
      public string ToVB()
      {
         return $"{VariableName} is Nothing";
      }
   }

   public class VariableComparison : IVariableComparison
   {
      public string Argument1;
      public string Argument2;
      public ComparisonOperator Operator;
      public VariableComparison(string arg1, ComparisonOperator op, string arg2)
      {
         Argument1 = arg1;
         Argument2 = arg2;
         Operator = op;
      }
      public string ToLang(Language lang)
      {
         return (lang == Language.CSharp) ? ToCS() : ToVB();
      }
      public string ToCS()
      {
         // Arguments are inserted as written, so they must already be expressions in the target
         // language. Example: x GTE 0 gives x >= 0 in both, while EQ gives x == 0 in C# and x = 0
         // in VB.
         return $"{Argument1} {Operator.ToCS()} {Argument2}";
      }
      public string ToVB()
      {
         return $"{Argument1} {Operator.ToVB()} {Argument2}";
      }
   }

   public class ComparisonCollection
   {
   }
}
