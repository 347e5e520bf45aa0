using System;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// Plain object copy of a Record: Child holds a raw offset and Name may be null, which Pack
    /// treats as "no name field".
    /// </summary>
    internal class RecordObject
    {
        private ObjectOffset child;
        private System.String name;
        public ObjectOffset Child() { return this.child; }
        public System.String Name() { return this.name; }
        public RecordObject() {
            Child(default(ObjectOffset));
            Name(default(System.String));
        }
        public void Child(ObjectOffset child) { this.child = child; }
        public void Name(System.String name) { this.name = name; }
    }

    /// <summary>
    /// Read view over one table in a RecordBuffer; field 0 (vtable slot 4) is Child, field 1 (slot
    /// 6) is Name.
    /// </summary>
    internal struct Record : IRecord
    {
        private RecordStorage storage;

        public ObjectOffset Child()
        {
            // A zero slot offset means the field was not written, so the default is returned
            // instead of reading the buffer.
            int o = this.storage.GetFieldOffset(4);
            // The stored int is returned as an offset as it stands, with no base added, so it is
            // only meaningful against the same buffer.
            return o != 0 ? (ObjectOffset)this.storage.Buffer().ReadInt32(o + this.storage.Position()) : default(ObjectOffset);
        }
        public System.String Name()
        {
            int o = this.storage.GetFieldOffset(6);
            // Returns null rather than an empty string when the name field is absent.
            return o != 0 ? this.storage.wO7SVpcpT7wee1(o + this.storage.Position()) : null;
        }
        public byte[] GetNameBytes()
        {
            return this.storage.alv<byte>(6);
        }
        public System.ArraySegment<System.Byte>? GetNameSegment()
        {
            return this.storage.alw(6);
        }
        public RecordBuffer __n8014642f393d3639acecbc7b()
        {
            return this.storage.Buffer();
        }
        public void Assign(int position, RecordBuffer buffer)
        {
            this.storage = new RecordStorage(position, buffer);
        }
        public Record Init(int position, RecordBuffer buffer)
        {
            this.Assign(position, buffer);
            return this;
        }
        public static Record GetRootAs(RecordBuffer buffer)
        {
            return Record.ReadRootFrom(buffer, default(Record));
        }
        public static Record ReadRootFrom(RecordBuffer buffer, Record record)
        {
            // The root offset is read at the buffer's current position and added to it, giving the
            // absolute table start.
            return record.Init(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static void EnsureInitialized() { Diagnostics2.EnsureCompatible(); }
        /// <summary>
        /// Returns false when Child was never written, because in-place mutation can only overwrite
        /// existing bytes and never adds a field.
        /// </summary>
        public bool MutateChild(ObjectOffset child) { int o = this.storage.GetFieldOffset(4); if (o == 0) { return false; } else { this.storage.Buffer().P9K4VYLdptlC(o + this.storage.Position(), (int)child); return true; } }
        public static RecordRef<Record> ToOffset(RecordWriter builder)
        {
            return new RecordRef<Record>(builder.EndTable());
        }
        public static void StartRecord(RecordWriter builder) { builder.StartTable(2); }
        public static void AddChild(RecordWriter builder, ObjectOffset child) { builder.aka(0, (int)child, 0); }
        public static void AddName(RecordWriter builder, StringOffset nameOffset) { builder.AddOffset(1, nameOffset.qiAEokJEI2d, 0); }
        public static RecordRef<Record> CreateRecord(RecordWriter builder, ObjectOffset child, StringOffset nameOffset)
        {
            // Two field slots are reserved; AddChild and AddName use indexes 0 and 1, which must
            // stay below this count.
            builder.StartTable(2);
            // The name string must already be built before the table is started, since strings
            // cannot be written while a table is open.
            Record.AddName(builder, nameOffset);
            Record.AddChild(builder, child);
            return Record.ToOffset(builder);
        }
        public static RecordRef<Record> Pack(RecordWriter builder, RecordObject _o)
        {
            if (_o == null) return default(RecordRef<Record>);
            // The string is written before CreateRecord opens the table; moving this call inside
            // the table would break the builder nesting.
            var name_Offset = _o.Name() == null ? default(StringOffset) : builder.slZpUaqHy_39UY2uud(_o.Name());
            return Record.CreateRecord(builder, _o.Child(), name_Offset);
        }
        public void PackInto(RecordObject _o)
        {
            _o.Child(this.Child());
            _o.Name(this.Name());
        }
        public RecordObject Unpack()
        {
            var _o = new RecordObject();
            this.PackInto(_o);
            return _o;
        }
    }
}
