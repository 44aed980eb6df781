/*
 * Depth-first, pre-order walks over ITreeNode<T> trees: each node comes before its children, and
 * children come in the order Children lists them. RecurseIf also prunes: a node that fails the
 * predicate is skipped together with its whole subtree.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using Utility.Extensions;

namespace Utility.DataStructures
{
    public static class ITreeNodeExtensions
    {
        public static IEnumerable<T> RecurseItems<T>(this ITreeNode<T> root)
        {
            yield return root.Item;

            foreach (var node in root.Children)
            {
                foreach (var val in RecurseItems(node))
                    yield return val;
            }
        }

        /// <summary>
        /// Does a depth-first enumeration of all the children.
        /// </summary>
        public static IEnumerable<TN> Recurse<TN, T>(this TN root) where TN : class, ITreeNode<T>
        {
            yield return root;
            // The explicit cast in this foreach throws InvalidCastException if a child is not a
            // TN.
            foreach (TN node in root.Children)
            {
                foreach (TN childVal in node.Recurse<TN, T>())
                    yield return childVal;
            }
        }
        
        public static IEnumerable<TN> RecurseIf<TN, T>(this TN root, Func<TN, bool> includeNode) where TN: class, ITreeNode<T>
        {
            if (root == null)
                yield break;
            // Example: if the root passes and child A fails, A and all its descendants are left
            // out even if they would pass.
            if (includeNode(root))
            {
                yield return root;
                foreach (var child in root.Children)
                foreach (var node in (child as TN).RecurseIf<TN, T>(includeNode))
                    yield return node;
            }
        }
    }
}
