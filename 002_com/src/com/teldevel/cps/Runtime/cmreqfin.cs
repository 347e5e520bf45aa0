using System;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// Single int32 field in slot 4; an absent field reads as 0, which cannot be told apart from a
    /// stored 0.
    /// </summary>
    internal struct Int32Table : IRecord
    {
        private RecordStorage storage;

        public void PackValue(IntValue _o)
        {
            _o.Value(this.Value());
        }
        public System.Int32 Value()
        {
            int o = this.storage.GetFieldOffset(4);
            // Missing field falls back to 0, matching the default of 0 passed to AddValue.
            return o != 0 ? this.storage.Buffer().ReadInt32(o + this.storage.Position()) : (int)0;
        }
        /// <summary>
        /// Fails with false instead of writing when the field is absent, for example when 0 was the
        /// default and was left out.
        /// </summary>
        public bool MutateValue(System.Int32 status) { int o = this.storage.GetFieldOffset(4); if (o == 0) { return false; } else { this.storage.Buffer().P9K4VYLdptlC(o + this.storage.Position(), status); return true; } }
        public IntValue UnpackValue()
        {
            var _o = new IntValue();
            this.PackValue(_o);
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
        public Int32Table InitInstance(int position, RecordBuffer buffer)
        {
            this.Assign(position, buffer);
            return this;
        }
        public static Int32Table GetRootAs(RecordBuffer buffer)
        {
            return Int32Table.ReadRootFrom(buffer, default(Int32Table));
        }
        public static Int32Table ReadRootFrom(RecordBuffer buffer, Int32Table table)
        {
            return table.InitInstance(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static void EnsureInitialized() { Diagnostics2.EnsureCompatible(); }
        public static RecordRef<Int32Table> EndInt32Table(RecordWriter builder) { return new RecordRef<Int32Table>(builder.EndTable()); }
        public static void StartInt32Table(RecordWriter builder) { builder.StartTable(1); }
        /// <summary>
        /// The last argument is the default; a value equal to it may be omitted from the buffer,
        /// after which MutateValue returns false.
        /// </summary>
        public static void AddValue(RecordWriter builder, System.Int32 status) { builder.aka(0, status, 0); }
        public static RecordRef<Int32Table> CreateInt32Table(RecordWriter builder, System.Int32 status)
        {
            builder.StartTable(1);
            Int32Table.AddValue(builder, status);
            return Int32Table.EndInt32Table(builder);
        }
        public static RecordRef<Int32Table> CreateFromValue(RecordWriter builder, IntValue _o)
        {
            // A null source gives a default reference, meaning no table is written.
            if (_o == null) return default(RecordRef<Int32Table>);
            return Int32Table.CreateInt32Table(builder, _o.Value());
        }
    }

    internal class IntValue
    {
        private System.Int32 value;
        public System.Int32 Value() { return this.value; }
        public void Value(System.Int32 value) { this.value = value; }
        public IntValue() {
            this.Value(0);
        }
    }
}
