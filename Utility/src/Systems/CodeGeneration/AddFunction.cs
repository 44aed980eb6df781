using System;

namespace Utility.Systems.CodeGeneration
{
    /// <summary>
    /// Use this C# "using" structure to create a function in your code.
    /// Requires a CodeManager to manage the code.
    /// The EndClause is automatically called when this class is disposed.
    /// Example:
    /// 
    /// CodeManager cm = new CodeManager(Language.VB);
    /// using(AddFunction fx = new AddFunction(cm, AccessModifier.Public, InstanceModifier.Shared, "doSomething", new VariableDeclaration(Types.Void), new ArgumentCollection() { new VariableDeclaration(Types.String, "arg1") }))
    /// {
    ///     cm.AppendLine("if(arg1 = foo) Then");
    ///     cm.PushClause();
    ///     cm.AppendLine("Console.WriteLine(\"Hello World: \" + arg1)");
    ///     cm.PopClause("");
    ///     
    /// } //EndFunction called
    /// 
    /// string vbCode = cm.ToString();
    /// />
    public class AddFunction : IDisposable
    {
        CodeManager _cm = null;
        string _fxnOrSub;
        public AddFunction(CodeManager cm, AccessModifier mod, InstanceModifier imod, string fxnName, VariableDeclaration retnType, ArgumentCollection arguments)
        {
            _cm = cm;
            if(_cm.Language == Language.CSharp)
            {
                _cm.Append(CodeBuilder.ToCS(mod) + " ");
                // The Normal instance modifier writes nothing, so no extra space is left in the
                // header.
                if(imod != InstanceModifier.Normal)
                    _cm.Append(CodeBuilder.ToCS(imod) + " ");
                _cm.Append(retnType.TypeNameWithBoundsCS() + " " + fxnName);
                FormatArgs(arguments);
                _cm.BeginClause();
            }
            else
            {
                _fxnOrSub = "";
                // In VB a void return type produces a Sub and anything else produces a Function.
                // The same word is stored so that Dispose can write the matching End Sub or End
                // Function.
                if(retnType.Type == Types.Void)
                    _fxnOrSub = "Sub";
                else
                    _fxnOrSub = "Function";

                _cm.Append(CodeBuilder.ToLang(mod, _cm.Language) + " "); //VB Spaces Before
                if (imod != InstanceModifier.Normal)
                    _cm.Append(CodeBuilder.ToLang(imod, _cm.Language) + " "); //VB Space Before
                _cm.Append(_fxnOrSub + " " + fxnName); //VB Space here

                FormatArgs(arguments);

                // VB puts the return type after the argument list, as in "Function f(...) as
                // Integer".
                if (retnType.Type != Types.Void)
                    _cm.Append(" as " + retnType.TypeNameWithBoundsVB()); //VB Space Before


                _cm.BeginClause();
            }
        }

        private void FormatArgs(ArgumentCollection args)
        {
            _cm.Append("(");
            if(args != null && args.Count > 0)
            {
                foreach(VariableDeclaration vd in args)
                {
                    _cm.Append(vd.Declare(_cm.Language) + ", "); //VB Argument spacing, We remove last below
                }
                // Removes the trailing ", " after the last argument. This only runs when at least
                // one argument was written.
                _cm.RemoveLast(2);
            }
            _cm.Append(")");
        }

        public void Dispose()
        {
            _cm.EndClause("End " + _fxnOrSub);
        }
    }


}
