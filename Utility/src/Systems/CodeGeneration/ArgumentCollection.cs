/*
 * List of argument declarations whose Add overload builds a scalar, unmodified variable from a
 * name and type.
 */
using System.Collections.Generic;

namespace Utility.Systems.CodeGeneration
{
   public class ArgumentCollection : List<VariableDeclaration>
   {
      public void Add(string name, Types type)
      {
         base.Add(new VariableDeclaration(name, type, 0, InstanceModifier.None));
      }
   }
}
