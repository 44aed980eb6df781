/*
 * Lets a float[] be read as a byte[] over the same memory by pinning the array and overwriting its
 * runtime header in place. Dispose must be called to unpin the array.
 */
using System;
using System.Runtime.InteropServices;
namespace Utility.Memory
{
    /// <summary>
    /// A class that lets you reinterpret a float[] as a byte[]
    /// </summary>
    public class Reinterpreter : IDisposable
    {
        public Reinterpreter(float[] buf)
        {
            this._union = default(Reinterpreter.Union);
            this._union.FloatArray = buf;
            // Pinning keeps the address from AddrOfPinnedObject valid while the header is edited.
            this._handle = GCHandle.Alloc(buf, GCHandleType.Pinned);
        }

        /// <summary>
        /// Writes the byte length into the length word just before the data and writes the byte[]
        /// type word at TYPE_OFFSET, then returns the same object through the overlapping field.
        /// Example: 3 floats become a 12-byte array. The header change is made on the object
        /// itself, so it also affects the float[] passed in.
        /// </summary>
        public unsafe byte[] ByteArray
        {
            get
            {
                byte* byteBuffer = (byte*)(void*)this._handle.AddrOfPinnedObject();
                UIntPtr* arrayLengthPointer = (UIntPtr*)(byteBuffer - Reinterpreter.PTR_SIZE);
                UIntPtr* type = (UIntPtr*)(byteBuffer - Reinterpreter.TYPE_OFFSET);
                *(IntPtr*)arrayLengthPointer = (IntPtr)(uint)(this._union.FloatArray.Length * sizeof(float));
                *type = Reinterpreter.BYTE_ARRAY;
                return this._union.ByteArray;
            }
        }

        public void Dispose()
        {
            this._handle.Free();
        }

        /// <summary>
        /// Both fields share offset 0, so one reference is visible as either array type without a
        /// cast.
        /// </summary>
        [StructLayout(LayoutKind.Explicit)]
        private struct Union
        {
            [FieldOffset(0)] public byte[] ByteArray;
            [FieldOffset(0)] public float[] FloatArray;
        }

        private GCHandle _handle;
        private Reinterpreter.Union _union;
        private static readonly UIntPtr BYTE_ARRAY;
        private static readonly UIntPtr FLOAT_ARRAY;
        private static readonly int PTR_SIZE;
        private static readonly int TYPE_OFFSET;

        /// <summary>
        /// Reads the byte[] type word from a real pinned one-byte array, so the value matches the
        /// running runtime.
        /// </summary>
        static unsafe Reinterpreter()
        {
            Reinterpreter.PTR_SIZE = IntPtr.Size;
            // The type word is 2 words before the data on .NET (type, length) and 4 on Mono
            // (vtable, sync, bounds, length).
            Reinterpreter.TYPE_OFFSET = (Type.GetType("Mono.Runtime") != null ? 4 : 2) * Reinterpreter.PTR_SIZE;
            GCHandle handle = GCHandle.Alloc(new byte[1], GCHandleType.Pinned);
            byte* data = (byte*)(void*)handle.AddrOfPinnedObject();
            Reinterpreter.BYTE_ARRAY = *(UIntPtr*)(data - Reinterpreter.TYPE_OFFSET);
            handle.Free();
        }
    }

}
