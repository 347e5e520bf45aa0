using System;
using com.teldevel.cps.Runtime;
using Xunit;
using Record = com.teldevel.cps.Runtime.Record;

namespace ConfigMan.Tests
{
    public class RecordTests
    {
        private static RecordBuffer Finish(RecordWriter writer, int root)
        {
            writer.Finish(root);
            return new RecordBuffer(writer.SizedByteArray());
        }

        private static bool Verify(RecordBuffer buffer, Func<RecordReader, uint, bool> check)
        {
            return check(new RecordReader(buffer), (uint)buffer.ReadInt32(buffer.Position()));
        }

        [Fact]
        public void ScalarTablesArePackedVerifiedAndReadBack()
        {
            var w = new RecordWriter(16);
            var uintBuffer = Finish(w, RecordView.Wrap(w, 0xFFFFFFF0u).Value);
            Assert.True(Verify(uintBuffer, BlockValidator.IsValidBlock));
            Assert.True(Verify(uintBuffer, SimpleFieldChecks.IsValidUint32Field));
            var record = RecordView.ReadFrom(uintBuffer);
            Assert.Equal(0xFFFFFFF0u, record.Length());
            Assert.True(record.TryWriteLength(5u));
            Assert.Equal(5u, RecordView.ReadFrom(uintBuffer).Length());

            w = new RecordWriter(16);
            var zero = Finish(w, RecordView.Wrap(w, 0u).Value);
            Assert.False(RecordView.ReadFrom(zero).TryWriteLength(1u));

            w = new RecordWriter(16);
            var flag = Finish(w, FlagView.CreateWithFlag(w, true).Value);
            Assert.True(Verify(flag, IndexValidator.IsValidIndex));
            Assert.True(FlagView.ReadFrom(flag).ToFlagHolder().IsSet());

            w = new RecordWriter(16);
            var ints = Finish(w, IntTable.CreateIntTable(w, -5).Value);
            Assert.True(Verify(ints, Int32FieldChecks.IsValidInt32Field));
            Assert.Equal(-5, IntTable.GetRootAs(ints).Unpack().Value());

            w = new RecordWriter(16);
            var int32 = Finish(w, Int32Table.CreateInt32Table(w, 42).Value);
            Assert.True(Verify(int32, FieldChecks.IsValidInt32Field));
            Assert.True(Int32Table.GetRootAs(int32).MutateValue(43));
            Assert.Equal(43, Int32Table.GetRootAs(int32).UnpackValue().Value());

            w = new RecordWriter(16);
            var pair = Finish(w, UintTable.CreateUintTable(w, 0x80000001u, 513).Value);
            Assert.True(Verify(pair, CombinedFieldChecks.IsValidUint32AndUint16Field));
            Assert.Equal(0x80000001u, UintTable.GetRootAs(pair).Value());
            Assert.Equal((ushort)513, UintTable.GetRootAs(pair).ShortValue());

            w = new RecordWriter(16);
            var boolean = Finish(w, BoolTable.CreateFromFlag(w, true).Value);
            Assert.True(Verify(boolean, SmallFieldChecks.IsValidByteField));
            Assert.True(BoolTable.GetRootAs(boolean).Unpack().Flag());

            w = new RecordWriter(16);
            var optional = Finish(w, OptionalBoolTable.CreateFromFlag(w, false).Value);
            Assert.True(Verify(optional, CompactFieldChecks.IsValidCompactByteField));
            Assert.False(OptionalBoolTable.GetRootAs(optional).MutateFlag(true));
        }

        [Fact]
        public void TruncatedRecordFailsVerification()
        {
            var w = new RecordWriter(16);
            var bytes = Finish(w, RecordView.Wrap(w, 7u).Value).bb.ToSizedArray();
            Array.Resize(ref bytes, bytes.Length - 6);
            Assert.False(Verify(new RecordBuffer(bytes), BlockValidator.IsValidBlock));
        }

        [Fact]
        public void NestedTablesArePackedVerifiedAndReadBack()
        {
            var w = new RecordWriter(64);
            var named = new RecordObject();
            named.Child((ObjectOffset)12);
            named.Name("cfg");
            var record = Finish(w, Record.Pack(w, named).Value);
            Assert.True(Verify(record, ExtendedFieldChecks.IsValidNestedField));
            Assert.Equal((ObjectOffset)12, Record.GetRootAs(record).Child());
            Assert.Equal("cfg", Record.GetRootAs(record).Name());
            w = new RecordWriter(16);
            Assert.Null(Record.GetRootAs(Finish(w, Record.Pack(w, new RecordObject()).Value)).Name());

            w = new RecordWriter(32);
            var holder = new OptionalHolder();
            holder.SetValue(new RecordLink());
            var optional = Finish(w, OptionalView.ReadOptional(w, holder).Value);
            Assert.True(Verify(optional, RangeValidator.IsValidRange));
            Assert.NotNull(OptionalView.Read(optional).CreateTarget().Value());
            w = new RecordWriter(32);
            Assert.Null(OptionalView.Read(Finish(w, OptionalView.ReadOptional(w, new OptionalHolder()).Value)).OptionalPart());

            // Each part comes back in its own slot; an absent part comes back as null.
            w = new RecordWriter(64);
            var sink = new RecordSink();
            sink.SetPrimary(new RecordLink());
            sink.SetHeader(new RecordLink());
            sink.SetFooter(new ComponentInfo());
            var read = ExtendedView.ReadFrom(Finish(w, ExtendedView.Wrap(w, sink).Value)).CreateWriter();
            Assert.NotNull(read.Primary());
            Assert.Null(read.Secondary());
            Assert.NotNull(read.Header());
            Assert.Null(read.Extra());
            Assert.NotNull(read.Footer());
        }

        [Fact]
        public void SessionAndInfoTablesArePackedAndReadBack()
        {
            var w = new RecordWriter(64);
            var request = new SessionRequest();
            request.SetSource(3u);
            request.SetTarget(4u);
            request.SetData(new System.Collections.Generic.List<byte> { 1, 2, 3 });
            request.SetOutputSize(8u);
            var session = SessionTable.GetRootAs(Finish(w, SessionTable.Pack(w, request).Value));
            Assert.Equal(3u, session.Source());
            Assert.Equal(4u, session.Target());
            Assert.Equal(new byte[] { 1, 2, 3 }, session.GetDataBytes());
            Assert.Equal(8u, session.OutputSize());

            w = new RecordWriter(64);
            var reply = new SessionResult();
            SessionReplyTable.GetRootAs(Finish(w, SessionReplyTable.CreateSessionReplyTable(w, 1u, new byte[] { 5 }, new byte[] { 6, 7 }).Value)).PackInto(reply);
            Assert.Equal(1u, reply.Status());
            Assert.Equal(new byte[] { 5 }, reply.Input().ToArray());
            Assert.Equal(new byte[] { 6, 7 }, reply.Output().ToArray());

            w = new RecordWriter(16);
            var info = new InfoRequest();
            info.SetApiInfo(0x1122334455667788ul);
            Assert.Equal(0x1122334455667788ul, UlongTable.GetRootAs(Finish(w, UlongTable.Pack(w, info).Value)).Value());
        }
    }
}
