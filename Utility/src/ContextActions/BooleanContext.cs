/*
 * A context entry whose on/off state lives outside it: State reads and writes go straight to the
 * getter and setter delegates given at construction, so no value is stored here.
 */
using System;

namespace Utility.ContextActions
{
    public class BooleanContext : ContextBase, IContextBooleanState
    {
        Func<bool> _getter;
        Action<bool> _setter;

        public bool State { 
            get => _getter();
            set => _setter(value);
        }

        public BooleanContext(string name, bool enabled, Func<bool> getter, Action<bool> setter) : base(name, enabled)
        {
            _getter = getter;
            _setter = setter;
        }
    }
}
