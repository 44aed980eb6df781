/*
 * Context entries share a Name and an Enabled flag. Each kind is a runnable Action, a toggle, a
 * pick among states, or a nested group.
 */
using System;
using System.Collections.Generic;

namespace Utility.ContextActions
{
    public interface IContextBase
    {
        string Name { get; }
        bool Enabled { get; }
    }

    public interface IContextAction : IContextBase
    {
        Action Action { get; }
    }

    public interface IContextBooleanState : IContextBase
    {
        bool State { get; set; }
    }

    public interface IContextCollection : IContextBase
    {
        bool FlattenHierarchy { get; }
        /// <summary>
        /// Elements are typed as IContextBase, so a group can hold other groups.
        /// </summary>
        List<IContextBase> ContextElements { get; }
    }

    public interface IContextMultiState : IContextBase
    {
        List<object> AvailableStates { get; set; }
        object State { get; set; }
    }
}
