using System;

namespace Utility.Systems.CodeGeneration
{
    /// <summary>
    /// Use this C# "using" structure to create a class in your code. This is an alternative to AddFunction when you don't need the declaration arguments.
    /// Requires a CodeManager to manage the code.
    /// The EndClause is automatically called when this class is disposed.
    /// Example:
    /// 
    /// CodeManager cm = new CodeManager(Language.VB);
    /// using(AddClass cls = new AddClass(cm, "my_class", AccessModifier.Public, InstanceModifier.Normal))
    /// {
    ///     cm.WriteSub(AccessModifier.Public, InstanceModifier.Shared, "doSomething", new VariableDeclaration(Types.Void), new ArgumentCollection() { new VariableDeclaration(Types.String, "arg1") });
    ///     cm.AppendLine("if(arg1 = foo) Then");
    ///     cm.PushClause();
    ///     cm.AppendLine("Console.WriteLine(\"Hello World: \" + arg1)");
    ///     cm.PopClause("");
    ///     
    /// } //EndClasss called
    /// 
    /// string vbCode = cm.ToString();
    /// />
    public class AddClass : IDisposable
    {
        CodeManager _cm = null;
        /// <summary>
        /// The header is written as access modifier, instance modifier, class keyword and name,
        /// separated by spaces, in the manager's language. The body opens straight after.
        /// </summary>
        public AddClass(CodeManager cm, string clsName, AccessModifier mod, InstanceModifier imod)
        {
            _cm = cm;
            _cm.Append(CodeBuilder.ToLang(mod, _cm.Language) + " " + CodeBuilder.ToLang(imod, _cm.Language) + " " + CodeBuilder.ToLang(KeywordExtras.Class, _cm.Language) + " " + clsName);
            _cm.BeginClause();
        }

        public void Dispose()
        {
            _cm.EndClause("End Class");
        }
    }


}
