using System.Collections.Generic;

namespace Utility.DataStructures
{
    /// <summary>
    /// Read/write array view with a fixed count, implemented over lists, 2D arrays, a constant
    /// or a value delegate (see IArrayExtensions).
    /// </summary>
    public interface IArray<T> : IEnumerable<T>
    {
        T this[int index] { get; set; }
        int Count { get; }
        T First();
        T Last();
        List<T> ToList();
    }
}
