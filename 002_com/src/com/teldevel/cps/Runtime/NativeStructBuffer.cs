/*
 * Keeps a T in unmanaged memory of Marshal.SizeOf<T>() bytes. Three constructors allocate a block
 * and fill it from a value, from bytes or not at all, while the nint constructor wraps an address
 * it does not own. ReadValue and ToBytes marshal the block back out, and the finalizer passes it
 * to FreeMemory.
 */
using System;
using System.Runtime.InteropServices;

namespace com.teldevel.cps.Runtime
{
    internal partial class NativeStructBuffer<T>
    {
        private nint pointer;

        /// <summary>
        /// Calls FreeMemory before taking a new block, and sets ownsMemory to true before
        /// SetPointer so the flag always matches the pointer it describes.
        /// </summary>
        private void Allocate()
        {
            FreeMemory();
            ownsMemory = true;
            SetPointer(Marshal.AllocHGlobal(SizeOf()));
        }

        private bool ownsMemory;

        /// <summary>
        /// If marshalling throws, the memory is freed and the exception is passed on, so no object
        /// is left without its memory.
        /// </summary>
        public NativeStructBuffer(T obj)
        {
            Allocate();
            try
            {
                Marshal.StructureToPtr<T>(obj, GetPointer(), false);
            }
            catch
            {
                FreeMemory();
                throw;
            }
        }

        public NativeStructBuffer(nint offset)
        {
            // ownsMemory stays false here, marking the address as borrowed rather than allocated
            // by this object.
            ownsMemory = false;
            SetPointer(offset);
        }

        public int SizeOf()
        {
            return Marshal.SizeOf<T>();
        }

        private void SetPointer(nint value)
        {
            pointer = value;
        }

        public T ReadValue()
        {
            return (T)Marshal.PtrToStructure(GetPointer(), typeof(T));
        }

        public NativeStructBuffer(byte[] data)
        {
            // The array must match the marshalled size exactly, e.g. 8 bytes for a struct of two
            // ints; a null array throws NullReferenceException here, before anything is allocated.
            if (data.Length != SizeOf())
            {
                throw new Exception("Invalid data");
            }

            Allocate();
            Marshal.Copy(data, 0, GetPointer(), SizeOf());
        }

        ~NativeStructBuffer()
        {
            FreeMemory();
        }

        public nint GetPointer()
        {
            return pointer;
        }

        public byte[] ToBytes()
        {
            var array = new byte[SizeOf()];
            Marshal.Copy(GetPointer(), array, 0, SizeOf());
            return array;
        }

        public NativeStructBuffer()
        {
            Allocate();
        }
    }
}
