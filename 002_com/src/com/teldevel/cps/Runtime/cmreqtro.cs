using System;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// Two fields: a uint32 in slot 4 and a uint16 in slot 6, each defaulting to 0 when absent.
    /// </summary>
    internal struct UintTable : IRecord
    {
        private RecordStorage storage;

        public System.UInt32 Value()
        {
            int o = this.storage.GetFieldOffset(4);
            // Read as unsigned, so values above int.MaxValue come back intact instead of negative.
            return o != 0 ? this.storage.Buffer().ReadUInt32(o + this.storage.Position()) : (uint)0;
        }
        public System.UInt16 ShortValue()
        {
            int o = this.storage.GetFieldOffset(6);
            return o != 0 ? this.storage.Buffer().ajt(o + this.storage.Position()) : (ushort)0;
        }
        public UintObject Unpack()
        {
            var _o = new UintObject();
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
        public UintTable InitInstance(int position, RecordBuffer buffer)
        {
            this.Assign(position, buffer);
            return this;
        }
        public static UintTable GetRootAs(RecordBuffer buffer)
        {
            return UintTable.ReadRootFrom(buffer, default(UintTable));
        }
        public static UintTable ReadRootFrom(RecordBuffer buffer, UintTable table)
        {
            return table.InitInstance(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static void EnsureInitialized() { Diagnostics2.EnsureCompatible(); }
        public static RecordRef<UintTable> EndUintTable(RecordWriter builder) { return new RecordRef<UintTable>(builder.EndTable()); }
        /// <summary>
        /// Two slots match the field indexes 0 and 1 used by AddUint and AddShort.
        /// </summary>
        public static void StartUintTable(RecordWriter builder) { builder.StartTable(2); }
        public static void AddUint(RecordWriter builder, System.UInt32 signatureTemplateID) { builder.AddUInt32(0, signatureTemplateID, 0); }
        public static void AddShort(RecordWriter builder, System.UInt16 mode) { builder.aPiJL8PmfdQkV9b(1, mode, 0); }
        public static RecordRef<UintTable> CreateUintTable(RecordWriter builder, System.UInt32 signatureTemplateID, System.UInt16 mode)
        {
            // The uint32 is added before the uint16, which can let the builder keep alignment
            // padding small; either order gives a valid table.
            builder.StartTable(2);
            UintTable.AddUint(builder, signatureTemplateID);
            UintTable.AddShort(builder, mode);
            return UintTable.EndUintTable(builder);
        }
        public static RecordRef<UintTable> Pack(RecordWriter builder, UintObject _o)
        {
            if (_o == null) return default(RecordRef<UintTable>);
            return UintTable.CreateUintTable(builder, _o.Value(), _o.ShortValue());
        }
        public void PackInto(UintObject _o)
        {
            _o.Value(this.Value());
            _o.ShortValue(this.ShortValue());
        }
        /// <summary>
        /// Each mutator checks only its own slot, so one field can be mutable while the other is
        /// absent and returns false.
        /// </summary>
        public System.Boolean MutateUint(System.UInt32 signatureTemplateID) { int o = this.storage.GetFieldOffset(4); if (o == 0) { return false; } else { this.storage.Buffer().WriteUInt32(o + this.storage.Position(), signatureTemplateID); return true; } }
        public System.Boolean MutateShort(System.UInt16 mode) { int o = this.storage.GetFieldOffset(6); if (o == 0) { return false; } else { this.storage.Buffer().WVffn7IrDYVB4M6(o + this.storage.Position(), mode); return true; } }
    }

    internal class UintObject
    {
        private System.UInt32 value;
        private System.UInt16 shortValue;
        public System.UInt32 Value() { return this.value; }
        public System.UInt16 ShortValue() { return this.shortValue; }
        public void Value(System.UInt32 value) { this.value = value; }
        public void ShortValue(System.UInt16 shortValue) { this.shortValue = shortValue; }
        public UintObject() {
            this.Value(0);
            this.ShortValue(0);
        }
    }
}
