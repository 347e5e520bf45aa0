using System;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// Table with a single bool stored as one byte; any nonzero byte reads as true.
    /// </summary>
    internal struct BoolTable : IRecord
    {
        private RecordStorage storage;

        public System.Boolean Flag()
        {
            int o = this.storage.GetFieldOffset(4);
            // Nonzero test rather than equality with 1, so bytes other than 0 and 1 still count as
            // true.
            return o != 0 ? 0!=this.storage.Buffer().ReadByte(o + this.storage.Position()) : (bool)false;
        }
        /// <summary>
        /// Writes 1 or 0 only; returns false if the flag was omitted, which is possible when it was
        /// built as false.
        /// </summary>
        public bool MutateFlag(System.Boolean key) { int o = this.storage.GetFieldOffset(4); if (o == 0) { return false; } else { this.storage.Buffer().WriteByte(o + this.storage.Position(), (byte)(key ? 1 : 0)); return true; } }
        public BoolObject Unpack()
        {
            var _o = new BoolObject();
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
        public BoolTable InitInstance(int position, RecordBuffer buffer)
        {
            this.Assign(position, buffer);
            return this;
        }
        public static BoolTable GetRootAs(RecordBuffer buffer)
        {
            return BoolTable.ReadRootFrom(buffer, default(BoolTable));
        }
        public static BoolTable ReadRootFrom(RecordBuffer buffer, BoolTable table)
        {
            return table.InitInstance(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static RecordRef<BoolTable> CreateBoolTable(RecordWriter builder)
        {
            return new RecordRef<BoolTable>(builder.EndTable());
        }
        public static void EnsureInitialized() { Diagnostics2.EnsureCompatible(); }
        public static void StartBoolTable(RecordWriter builder) { builder.StartTable(1); }
        /// <summary>
        /// false is the default, so a false flag may not be stored and cannot later be mutated to
        /// true in place.
        /// </summary>
        public static void AddFlag(RecordWriter builder, System.Boolean key) { builder.AddBool(0, key, false); }
        public static RecordRef<BoolTable> CreateFromFlag(RecordWriter builder, System.Boolean key)
        {
            builder.StartTable(1);
            BoolTable.AddFlag(builder, key);
            return BoolTable.CreateBoolTable(builder);
        }
        public static RecordRef<BoolTable> Pack(RecordWriter builder, BoolObject _o)
        {
            if (_o == null) return default(RecordRef<BoolTable>);
            return BoolTable.CreateFromFlag(builder, _o.Flag());
        }
        public void PackInto(BoolObject _o)
        {
            _o.Flag(this.Flag());
        }
    }

    internal class BoolObject
    {
        private System.Boolean flag;
        public System.Boolean Flag() { return this.flag; }
        public void Flag(System.Boolean flag) { this.flag = flag; }
        public BoolObject() {
            this.Flag(false);
        }
    }
}
