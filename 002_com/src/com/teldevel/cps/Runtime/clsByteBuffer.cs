/*
 * Holds a byte array that can only grow. ByteBuffer owns the array and, after every change, copies
 * its reference and length into ByteBufferBase, which exposes them through GetData and GetLength.
 */
using System;

namespace com.teldevel.cps.Runtime
{
    internal abstract class ByteBufferBase
    {
        private byte[] data;

        private int length;

        [global::System.Runtime.CompilerServices.SpecialName]
        public int GetLength()
        {
            return length;
        }

        [global::System.Runtime.CompilerServices.SpecialName]
        protected void SetData(byte[] value)
        {
            data = value;
        }

        [global::System.Runtime.CompilerServices.SpecialName]
        public byte[] GetData()
        {
            return data;
        }

        [global::System.Runtime.CompilerServices.SpecialName]
        protected void SetLength(int value)
        {
            length = value;
        }

        public abstract void Grow(int pos);
    }

    internal sealed class ByteBuffer : ByteBufferBase
    {
        private byte[] buffer;

        void UpdateBase()
        {
            // Must run after each reassignment of buffer, or GetLength and GetData go on reporting
            // the old array.
            SetLength(buffer.Length);
            SetData(buffer);
        }

        public ByteBuffer(byte[] data)
        {
            buffer = data;
            UpdateBase();
        }

        public override void Grow(int newSize)
        {
            // The mask 0xC0000000 tests the top two bits of the current length, so this throws
            // once the length reaches 1,073,741,824.
            if ((GetLength() & 3221225472L) != 0)
            {
                throw new Exception("ByteBuffer: cannot grow buffer beyond 2 gigabytes.");
            }

            if (newSize < GetLength())
            {
                throw new Exception("ByteBuffer: cannot truncate buffer.");
            }

            var array = new byte[newSize];
            // Old bytes go to the end of the new array: growing 4 bytes to 6 puts them at indices
            // 2 to 5 and leaves indices 0 and 1 zero.
            Buffer.BlockCopy(buffer, 0, array, newSize - GetLength(), GetLength());
            buffer = array;
            UpdateBase();
        }
    }
}
