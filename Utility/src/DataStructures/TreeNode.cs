/*
 * Generic tree node holding an item, its parent and an ordered child list. Build grows a whole
 * tree from a root item, depth-first, calling the children function once for each node. Each
 * child's Parent is set to the node that created it, and the root gets no parent.
 */
using System;
using System.Collections.Generic;

namespace Utility.DataStructures
{
    /// <summary>
    /// Semi-lightweight functionality provider for tree-like structures.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class TreeNode<T> : ITreeNode<T>
    {
        public T Item { get; set; }
        public TreeNode<T> Parent { get; set; }
        /// <summary>
        /// Interface covariance lets the List&lt;TreeNode&lt;T&gt;&gt; be exposed as
        /// IEnumerable&lt;ITreeNode&lt;T&gt;&gt;.
        /// </summary>
        IEnumerable<ITreeNode<T>> ITreeNode<T>.Children => Children;
        public List<TreeNode<T>> Children { get; } = new List<TreeNode<T>>();

        public TreeNode(TreeNode<T> parent, T item)
        {
            Parent = parent;
            Item = item;
        }

        public TreeNode(T item)
        {
            Item = item;
        }

        public static TreeNode<T> Build(T rootElement, Func<T, IEnumerable<T>> getChildrenFromParent)
        {
            Action<TreeNode<T>> AddChildren = (tn) => 
            {
                foreach (var param in getChildrenFromParent(tn.Item))
                    tn.Children.Add(new TreeNode<T>(tn, param));
            };

            // Declared as null first so the lambda can refer to itself when recursing.
            Action<TreeNode<T>> Build = null;
            Build = (tn) =>
            {
                AddChildren(tn);
                // Recursion ends only where getChildrenFromParent returns no children, and its
                // depth equals the depth of the tree.
                foreach (var child in tn.Children)
                    Build(child);
            };

            var result = new TreeNode<T>(rootElement);
            Build(result);
            return result;
        }
    }
}
