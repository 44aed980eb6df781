/*
 * Generic tree node holding an Item and its child nodes of the same type.
 */
using System.Collections.Generic;

namespace Utility.DataStructures
{
    public interface ITreeNode<T>
    {
        IEnumerable<ITreeNode<T>> Children { get; }
        T Item { get; }
    }
}
