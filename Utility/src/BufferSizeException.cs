/*
 * Exception for a buffer with the wrong number of elements; its message names the buffer in single
 * quotes and gives the expected element count.
 */
using System;
using Utility.Extensions;

namespace Utility
{
    [Serializable]
    public class BufferSizeException : Exception
    {
        public BufferSizeException(string varName, int expectedCount)
            : base(MakeMessage(varName, expectedCount)) { }

        private static String MakeMessage(string varName, int expectedCount)
        {
            return "Buffer " + varName.InSingleQuotes() + " was incorrectly sized. Expected " + expectedCount + " elements.";
        }
    }
}
