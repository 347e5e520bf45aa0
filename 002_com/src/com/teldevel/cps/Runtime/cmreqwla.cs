using System;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// Same single-byte bool layout as BoolTable, read back into a FlagObject.
    /// </summary>
    internal struct OptionalBoolTable : IRecord
    {
        private RecordStorage storage;

        public System.Boolean Flag()
        {
            int o = this.storage.GetFieldOffset(4);
            return o != 0 ? 0!=this.storage.Buffer().ReadByte(o + this.storage.Position()) : (bool)false;
        }
        /// <summary>
        /// Returns false when the flag was left out, as happens for false with the false default.
        /// </summary>
        public bool MutateFlag(System.Boolean isAdd) { int o = this.storage.GetFieldOffset(4); if (o == 0) { return false; } else { this.storage.Buffer().WriteByte(o + this.storage.Position(), (byte)(isAdd ? 1 : 0)); return true; } }
        public FlagObject Unpack()
        {
            var _o = new FlagObject();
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
        public OptionalBoolTable InitInstance(int position, RecordBuffer buffer)
        {
            this.Assign(position, buffer);
            return this;
        }
        public static OptionalBoolTable GetRootAs(RecordBuffer buffer)
        {
            return OptionalBoolTable.ReadRootFrom(buffer, default(OptionalBoolTable));
        }
        public static OptionalBoolTable ReadRootFrom(RecordBuffer buffer, OptionalBoolTable table)
        {
            return table.InitInstance(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static void EnsureInitialized() { Diagnostics2.EnsureCompatible(); }
        public static RecordRef<OptionalBoolTable> EndTable(RecordWriter builder)
        {
            return new RecordRef<OptionalBoolTable>(builder.EndTable());
        }
        public static void StartTable(RecordWriter builder) { builder.StartTable(1); }
        /// <summary>
        /// Passing the default false lets the builder skip writing a false flag.
        /// </summary>
        public static void AddFlag(RecordWriter builder, System.Boolean isAdd) { builder.AddBool(0, isAdd, false); }
        public static RecordRef<OptionalBoolTable> CreateFromFlag(RecordWriter builder, System.Boolean isAdd)
        {
            builder.StartTable(1);
            OptionalBoolTable.AddFlag(builder, isAdd);
            return OptionalBoolTable.EndTable(builder);
        }
        public static RecordRef<OptionalBoolTable> Pack(RecordWriter builder, FlagObject _o)
        {
            if (_o == null) return default(RecordRef<OptionalBoolTable>);
            return OptionalBoolTable.CreateFromFlag(builder, _o.Flag());
        }
        public void PackInto(FlagObject _o)
        {
            _o.Flag(this.Flag());
        }
    }

    internal class FlagObject
    {
        private System.Boolean flag;
        public System.Boolean Flag() { return this.flag; }
        public void Flag(System.Boolean flag) { this.flag = flag; }
        public FlagObject() {
            this.Flag(false);
        }
    }
}
