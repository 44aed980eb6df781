/*
 * A named context entry that carries an Action to run; nothing in this type invokes it.
 */
using System;

namespace Utility.ContextActions
{
    public class ContextAction : ContextBase, IContextAction
    {
        public Action Action { get; set; }

        public ContextAction(string name, bool enabled, Action action) : base(name, enabled)
        {
            Action = action;
        }
    }
}
