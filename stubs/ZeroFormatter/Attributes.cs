// Stand-in for the outside library ZeroFormatter, written from its callers in RasMapperLib
// (Render/RowInfo.vb). Only the markers are used: a type marked ZeroFormattable lays its fields
// out by their Index values. Nothing in the code base serializes with it.
using System;

namespace ZeroFormatter
{
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Struct, AllowMultiple = false, Inherited = true)]
    public class ZeroFormattableAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.Field | AttributeTargets.Property, AllowMultiple = false, Inherited = true)]
    public class IndexAttribute : Attribute
    {
        public int Index { get; }

        public IndexAttribute(int index)
        {
            Index = index;
        }
    }
}
