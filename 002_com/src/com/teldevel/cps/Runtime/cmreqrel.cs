using System;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// Single int32 table; absent and zero both read as 0.
    /// </summary>
    internal struct IntTable : IRecord
    {
        private RecordStorage storage;

        public System.Int32 Value()
        {
            int o = this.storage.GetFieldOffset(4);
            return o != 0 ? this.storage.Buffer().ReadInt32(o + this.storage.Position()) : (int)0;
        }
        /// <summary>
        /// Returns false without writing when the field is missing from the buffer.
        /// </summary>
        public bool MutateValue(System.Int32 the_object_id) { int o = this.storage.GetFieldOffset(4); if (o == 0) { return false; } else { this.storage.Buffer().P9K4VYLdptlC(o + this.storage.Position(), the_object_id); return true; } }
        public IntObject Unpack()
        {
            var _o = new IntObject();
            this.PackInto(_o);
            return _o;
        }
        public RecordBuffer __n8014642f393d3639acecbc7b()
        {
            return this.storage.Buffer();
        }
        public void Assign(int position, RecordBuffer buffer)
        {
            this.storage = new RecordStorage(position, buffer);
        }
        public IntTable InitInstance(int position, RecordBuffer buffer)
        {
            this.Assign(position, buffer);
            return this;
        }
        public static IntTable GetRootAs(RecordBuffer buffer)
        {
            return IntTable.ReadRootFrom(buffer, default(IntTable));
        }
        public static IntTable ReadRootFrom(RecordBuffer buffer, IntTable table)
        {
            return table.InitInstance(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static void EnsureInitialized() { Diagnostics2.EnsureCompatible(); }
        public static RecordRef<IntTable> EndTable(RecordWriter builder) { return new RecordRef<IntTable>(builder.EndTable()); }
        public static void StartIntTable(RecordWriter builder) { builder.StartTable(1); }
        /// <summary>
        /// Default 0 means an id of 0 may be left out of the buffer entirely.
        /// </summary>
        public static void AddInt(RecordWriter builder, System.Int32 the_object_id) { builder.aka(0, (int)the_object_id, 0); }
        public static RecordRef<IntTable> CreateIntTable(RecordWriter builder, System.Int32 the_object_id)
        {
            builder.StartTable(1);
            IntTable.AddInt(builder, the_object_id);
            return IntTable.EndTable(builder);
        }
        /// <summary>
        /// Null input yields a default reference rather than an empty table.
        /// </summary>
        public static RecordRef<IntTable> Pack(RecordWriter builder, IntObject _o)
        {
            if (_o == null) return default(RecordRef<IntTable>);
            return IntTable.CreateIntTable(builder, _o.Value());
        }
        public void PackInto(IntObject _o)
        {
            _o.Value(this.Value());
        }
    }

    internal class IntObject
    {
        private System.Int32 value;
        public System.Int32 Value() { return this.value; }
        public void Value(System.Int32 value) { this.value = value; }
        public IntObject() {
            this.Value(0);
        }
    }
}
