/*
 * Enums and an interface used by code generation. They cover modifiers, basic types, arithmetic,
 * comparison and logical operators, and keywords, plus a comparison that renders to C# or VB
 * source.
 */
using System;

namespace Utility.Systems.CodeGeneration
{
    public enum InstanceModifier
    {
        None,
        Static,
        Constant,
        /// <summary>
        /// Normal is an alias of None, so both mean no static or constant modifier.
        /// </summary>
        Normal = None
    }

    public enum AccessModifier
    {
        Public,
        Protected,
        Private
    }

    public enum Types
    {
        Bool,
        Boolean = Bool,
        String,
        Int,
        Long,
        Float,
        Double,
        Void
    }

    public enum MathOperator
    {
        Add,
        Multiply,
        Subtract,
        Divide
    }

    public enum ComparisonOperator
    {
        EQ,
        NEQ,
        GT,
        GTE,
        LT,
        LTE
    }

    public enum BinaryOperator
    {
        AND,
        OR
    }

    public interface IVariableComparison
    {
        /// <summary>
        /// Language resolves to Utility.Systems.Language through the enclosing namespace.
        /// </summary>
        string ToLang(Language lang);
        string ToCS();
        string ToVB();
    }

    public enum KeywordExtras
    {
        If,
        Else,
        New,
        Class,
        Throw,
        Namespace,
        Imports,
        Return
    }
}
