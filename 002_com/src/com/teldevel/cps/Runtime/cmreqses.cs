using System;
using System.Collections.Generic;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// A session request: source in slot 4, target in slot 6, the data bytes in slot 8 and the
    /// output size in slot 10.
    /// </summary>
    internal struct SessionTable : IRecord
    {
        private RecordStorage storage;

        public System.UInt32 Source()
        {
            int o = this.storage.GetFieldOffset(4);
            return o != 0 ? this.storage.Buffer().ReadUInt32(o + this.storage.Position()) : (uint)0;
        }
        public System.UInt32 Target()
        {
            int o = this.storage.GetFieldOffset(6);
            return o != 0 ? this.storage.Buffer().ReadUInt32(o + this.storage.Position()) : (uint)0;
        }
        public byte[] GetDataBytes()
        {
            return this.storage.alv<byte>(8);
        }
        public System.UInt32 OutputSize()
        {
            int o = this.storage.GetFieldOffset(10);
            return o != 0 ? this.storage.Buffer().ReadUInt32(o + this.storage.Position()) : (uint)0;
        }
        public SessionTable InitInstance(int position, RecordBuffer buffer)
        {
            this.storage = new RecordStorage(position, buffer);
            return this;
        }
        public static SessionTable GetRootAs(RecordBuffer buffer)
        {
            return default(SessionTable).InitInstance(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static RecordRef<SessionTable> Pack(RecordWriter builder, SessionRequest _o)
        {
            if (_o == null) return default(RecordRef<SessionTable>);
            // The data vector is written before the table is started.
            var data_Offset = builder.CreateByteVector(_o.Data().ToArray());
            builder.StartTable(4);
            builder.AddUInt32(3, _o.OutputSize(), 0);
            builder.AddOffset(2, data_Offset, 0);
            builder.AddUInt32(1, _o.Target(), 0);
            builder.AddUInt32(0, _o.Source(), 0);
            return new RecordRef<SessionTable>(builder.EndTable());
        }
    }

    /// <summary>
    /// A session reply: status in slot 4, the input bytes in slot 6 and the output bytes in slot 8.
    /// </summary>
    internal struct SessionReplyTable : IRecord
    {
        private RecordStorage storage;

        public System.UInt32 Status()
        {
            int o = this.storage.GetFieldOffset(4);
            return o != 0 ? this.storage.Buffer().ReadUInt32(o + this.storage.Position()) : (uint)0;
        }
        public SessionReplyTable InitInstance(int position, RecordBuffer buffer)
        {
            this.storage = new RecordStorage(position, buffer);
            return this;
        }
        public static SessionReplyTable GetRootAs(RecordBuffer buffer)
        {
            return default(SessionReplyTable).InitInstance(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static RecordRef<SessionReplyTable> CreateSessionReplyTable(RecordWriter builder, System.UInt32 status, byte[] input, byte[] output)
        {
            var input_Offset = builder.CreateByteVector(input);
            var output_Offset = builder.CreateByteVector(output);
            builder.StartTable(3);
            builder.AddOffset(2, output_Offset, 0);
            builder.AddOffset(1, input_Offset, 0);
            builder.AddUInt32(0, status, 0);
            return new RecordRef<SessionReplyTable>(builder.EndTable());
        }
        /// <summary>
        /// An absent vector reads as an empty list.
        /// </summary>
        public void PackInto(SessionResult _o)
        {
            _o.SetStatus(this.Status());
            _o.SetInput(new List<byte>(this.storage.alv<byte>(6) ?? new byte[0]));
            _o.SetOutput(new List<byte>(this.storage.alv<byte>(8) ?? new byte[0]));
        }
    }

    /// <summary>
    /// One uint64 in slot 4, the address of the API info.
    /// </summary>
    internal struct UlongTable : IRecord
    {
        private RecordStorage storage;

        public System.UInt64 Value()
        {
            int o = this.storage.GetFieldOffset(4);
            return o != 0 ? this.storage.Buffer().ReadUInt64(o + this.storage.Position()) : (ulong)0;
        }
        public UlongTable InitInstance(int position, RecordBuffer buffer)
        {
            this.storage = new RecordStorage(position, buffer);
            return this;
        }
        public static UlongTable GetRootAs(RecordBuffer buffer)
        {
            return default(UlongTable).InitInstance(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static RecordRef<UlongTable> Pack(RecordWriter builder, InfoRequest _o)
        {
            if (_o == null) return default(RecordRef<UlongTable>);
            builder.StartTable(1);
            builder.AddUInt64(0, _o.ApiInfo(), 0);
            return new RecordRef<UlongTable>(builder.EndTable());
        }
    }
}
