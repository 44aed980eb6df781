/*
 * Pins two- or three-dimensional arrays of byte, bool, float, double, int or long in place and
 * passes the address of their first element to a callback, so native calls can read or write
 * straight into managed memory. Each overload tests T against the six types in turn, casts the
 * buffer through object to that concrete array type and runs Execute inside a fixed block. The
 * pointer is valid only while Execute runs, so the callback must not keep it. Any other element
 * type throws NotImplementedException.
 */
using System;

namespace H5Assist
{
    public partial class H5Reader
    {
        /// <summary>
        /// The two-dimensional twin of PinPointer(T[]): the same element types, pinned in place.
        /// </summary>
        protected unsafe void PinPointer<T>(T[,] buffer, Action<IntPtr> Execute)
        {
            // A generic T[,] cannot be fixed directly, hence the cast through object to the
            // concrete type. A multidimensional array is stored row-major in one block, so ptr
            // addresses element [0,0] with the rest following in order.
            if (typeof(T) == typeof(byte)) { fixed (byte* ptr = (byte[,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(bool)) { fixed (bool* ptr = (bool[,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(float)) { fixed (float* ptr = (float[,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(double)) { fixed (double* ptr = (double[,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(int)) { fixed (int* ptr = (int[,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(long)) { fixed (long* ptr = (long[,])(object)buffer) Execute((IntPtr)ptr); }
            else throw new NotImplementedException();
        }

        /// <summary>
        /// The three-dimensional twin of PinPointer(T[]).
        /// </summary>
        protected unsafe void PinPointer<T>(T[,,] buffer, Action<IntPtr> Execute)
        {
            // Same dispatch as the 2D overload: ptr addresses element [0,0,0], and the last index
            // varies fastest.
            if (typeof(T) == typeof(byte)) { fixed (byte* ptr = (byte[,,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(bool)) { fixed (bool* ptr = (bool[,,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(float)) { fixed (float* ptr = (float[,,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(double)) { fixed (double* ptr = (double[,,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(int)) { fixed (int* ptr = (int[,,])(object)buffer) Execute((IntPtr)ptr); }
            else if (typeof(T) == typeof(long)) { fixed (long* ptr = (long[,,])(object)buffer) Execute((IntPtr)ptr); }
            else throw new NotImplementedException();
        }
    }
}
