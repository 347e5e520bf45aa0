using System;
using Google.FlatBuffers;
using FlatByteBuffer = Google.FlatBuffers.ByteBuffer;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// The record run-time: thin classes over the FlatBuffers library, under the names the record
    /// tables use.
    /// </summary>
    internal interface IRecord
    {
    }

    /// <summary>
    /// A raw table offset as it is stored in a record; Record.Child casts it to and from int.
    /// </summary>
    internal enum ObjectOffset : int
    {
    }

    internal delegate bool LookupKey(RecordReader reader, uint tablePosition);

    internal struct RecordRef<T> where T : struct
    {
        public int Value;

        public RecordRef(int value)
        {
            Value = value;
        }
    }

    internal struct StringOffset
    {
        public int qiAEokJEI2d;

        public StringOffset(int value)
        {
            qiAEokJEI2d = value;
        }
    }

    internal static class Diagnostics2
    {
        /// <summary>
        /// Binds the tables to the FlatBuffers version they were written for.
        /// </summary>
        public static void EnsureCompatible()
        {
            FlatBufferConstants.FLATBUFFERS_25_2_10();
        }
    }

    /// <summary>
    /// Little-endian access to the bytes of a record; Position is where the root offset is read.
    /// </summary>
    internal class RecordBuffer
    {
        internal readonly FlatByteBuffer bb;

        public RecordBuffer(byte[] data)
        {
            bb = new FlatByteBuffer(data);
        }

        public RecordBuffer(FlatByteBuffer buffer)
        {
            bb = buffer;
        }

        public int Position() => bb.Position;

        public byte ReadByte(int index) => bb.Get(index);

        public void WriteByte(int index, byte value) => bb.PutByte(index, value);

        public ushort ajt(int index) => bb.GetUshort(index);

        public void WVffn7IrDYVB4M6(int index, ushort value) => bb.PutUshort(index, value);

        public int ReadInt32(int index) => bb.GetInt(index);

        public void P9K4VYLdptlC(int index, int value) => bb.PutInt(index, value);

        public uint ReadUInt32(int index) => bb.GetUint(index);

        public void WriteUInt32(int index, uint value) => bb.PutUint(index, value);

        public ulong ReadUInt64(int index) => bb.GetUlong(index);
    }

    /// <summary>
    /// One table in a RecordBuffer: slot offsets are vtable offsets (4 + 2 * field index).
    /// </summary>
    internal struct RecordStorage
    {
        private Table table;

        private RecordBuffer buffer;

        public RecordStorage(int position, RecordBuffer buffer)
        {
            table = new Table(position, buffer.bb);
            this.buffer = buffer;
        }

        public RecordBuffer Buffer() => buffer;

        public int Position() => table.bb_pos;

        public int GetFieldOffset(int vtableOffset) => table.__offset(vtableOffset);

        public int ResolveIndirect(int offset) => table.__indirect(offset);

        public string wO7SVpcpT7wee1(int offset) => table.__string(offset);

        public T[] alv<T>(int vtableOffset) where T : struct => table.__vector_as_array<T>(vtableOffset);

        public ArraySegment<byte>? alw(int vtableOffset) => table.__vector_as_arraysegment(vtableOffset);
    }

    /// <summary>
    /// Builds records back to front; Finish and SizedByteArray give the bytes to send.
    /// </summary>
    internal class RecordWriter : FlatBufferBuilder
    {
        public RecordWriter(int initialSize) : base(initialSize)
        {
        }

        public void AddUInt32(int slot, uint value, uint defaultValue) => AddUint(slot, value, defaultValue);

        public void AddUInt64(int slot, ulong value, ulong defaultValue) => AddUlong(slot, value, defaultValue);

        public void aka(int slot, int value, int defaultValue) => AddInt(slot, value, defaultValue);

        public void aPiJL8PmfdQkV9b(int slot, ushort value, ushort defaultValue) => AddUshort(slot, value, defaultValue);

        public StringOffset slZpUaqHy_39UY2uud(string text) => new StringOffset(CreateString(text).Value);

        public int CreateByteVector(byte[] data)
        {
            StartVector(1, data.Length, 1);
            Add(data);
            return EndVector().Value;
        }
    }

    /// <summary>
    /// Checks that a record's tables and fields lie inside its buffer before they are read.
    /// </summary>
    internal class RecordReader : Verifier
    {
        public RecordReader(RecordBuffer buffer) : base(buffer.bb)
        {
        }

        public bool O9Hmm2Y4bxD1ig3EEt(uint tablePosition, short vtableOffset, bool required) => VerifyString(tablePosition, vtableOffset, required);

        public bool VerifyTable(uint tablePosition, short vtableOffset, LookupKey key, bool required)
        {
            return base.VerifyTable(tablePosition, vtableOffset, (verifier, position) => key(this, position), required);
        }
    }
}
