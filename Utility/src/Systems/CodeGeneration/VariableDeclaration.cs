/*
 * Describes a variable by type, name, array rank and instance modifier, and renders its
 * declaration, array creation and element access as C# or VB text. The language-specific methods
 * share ArrayBounds, which writes one comma-separated slot per rank inside [] or (), filled from
 * the given length or index expressions or left blank when they don't match the rank.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.Systems.CodeGeneration
{
   public class VariableDeclaration
   {
      #region Members
      public Types Type;
      public string Name;
      /// <summary>
      /// Number of array dimensions; 0 means a scalar, and every bounds string is then empty.
      /// </summary>
      public int ArrayRank;
      public InstanceModifier IMod;
      #endregion
      #region Ctors
      /// <summary>
      /// This constructor leaves Name null; the named overload chains here and then sets it.
      /// </summary>
      public VariableDeclaration(Types type, int rank = 0, InstanceModifier imod = InstanceModifier.None)
      {
         this.IMod = imod;
         this.Type = type;
         this.ArrayRank = rank;
      }
      public VariableDeclaration(string name, Types type, int rank = 0, InstanceModifier imod = InstanceModifier.None)
         : this(type, rank, imod)
      {
         this.Name = name;
      }
      #endregion
      #region DECLARATION
      public string Declare(Language lang)
      {
         // Any language other than CSharp is rendered as VB.
         return (lang == Language.CSharp) ? DeclareCS() : DeclareVB();
      }
      public string DeclareCS()
      {
         var decl = "";
         // Only Constant is written; Static and None add no keyword, so a rank-2 int named m gives
         // int[,] m.
         if (IMod == InstanceModifier.Constant)
         {
            decl += $"{IMod.ToCS()} ";
         }
         decl += $"{TypeNameWithBoundsCS()} {Name}";
         return decl;
      }
      public string DeclareVB()
      {
         var decl = "Dim ";
         // Replaces "Dim " entirely, so a constant becomes e.g. "Const x as Integer".
         if (IMod == InstanceModifier.Constant)
         {
            decl = $"{IMod.ToVB()} ";
         }
         return decl + $"{this.Name} as {TypeNameWithBoundsVB()}";
      }
      #endregion
      #region DECLARATION AND INITIALIZATION
      public string DeclareInitializeArray(Language lang, IList<string> lenParams)
      {
         return lang == Language.CSharp ? DeclareInitializeArrayCS(lenParams) : DeclareInitializeArrayVB(lenParams);
      }
      public string DeclareInitializeArrayCS(IList<string> lenParams)
      {
         // Example: a rank-2 int named m with {"3","4"} gives int[,] m = new int[3,4].
         return $"{this.DeclareCS()} = {KeywordExtras.New.ToCS()} {TypeNameWithBoundsCS(lenParams)}";
      }
      public string DeclareInitializeArrayVB(IList<string> lenParams)
      {
         var decl = "Dim ";
         if (IMod == InstanceModifier.Constant)
         {
            decl = $"{IMod.ToVB()} ";
         }
         return $"{decl}{Name}{ArrayBoundsVB(lenParams)} as {TypeNameWithBoundsVB()}";
      }
      #endregion
      #region TYPE FORMATTING
      public string TypeNameWithBounds(Language lang, IList<string> lenParams = null)
      {
         return (lang == Language.CSharp) ? TypeNameWithBoundsCS(lenParams) : TypeNameWithBoundsVB(lenParams);
      }
      public string TypeNameWithBoundsCS(IList<string> lenParams = null)
      {
         return $"{Type.ToCS()}{ArrayBoundsCS(lenParams)}";
      }
      public string TypeNameWithBoundsVB(IList<string> lenParams = null)
      {
         return $"{Type.ToVB()}{ArrayBoundsVB(lenParams)}";
      }
      #endregion
      #region ARRAY ACCESSORS
      public string AccessArray(Language lang, params string[] lenParams)
      {
         return AccessArray(lang, lenParams.ToList());
      }
      /// <summary>
      /// With no indexes the brackets stay empty, e.g. m[,] for rank 2; with {"i","j"} it gives
      /// m[i,j] in C# or m(i,j) in VB.
      /// </summary>
      public string AccessArray(Language lang, IList<string> lenParams = null)
      {
         return lang == Language.CSharp ? $"{Name}{ArrayBoundsCS(lenParams)}" : $"{Name}{ArrayBoundsVB(lenParams)}";
      }
      public string ArrayBoundsCS(IList<string> lenParams = null)
      {
         return ArrayBounds("[", "]", lenParams);
      }
      public string ArrayBoundsVB(IList<string> lenParams = null)
      {
         return ArrayBounds("(", ")", lenParams);
      }
      private string ArrayBounds(string firstChar, string lastChar, IList<string> lenParams = null)
      {
         if (this.ArrayRank == 0) return "";

         // A missing or wrong-sized list is replaced by blank entries, since null elements
         // interpolate as empty text; rank 1 gives [] and rank 3 gives [,,].
         if (lenParams == null || lenParams.Count != ArrayRank)
         {
            lenParams = new string[this.ArrayRank];
         }
         string result = $"{firstChar}";
         for (int i = 0; i < ArrayRank; i++)
         {
            // Commas go after every slot but the last.
            result += (i < ArrayRank - 1) ? $"{lenParams[i]}," : $"{lenParams[i]}";
         }
         result += $"{lastChar}";
         return result;
      }
      #endregion
   }
}
