namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// A nested table that OptionalView and ExtendedView point to; it is read back into a
    /// RecordLink.
    /// </summary>
    internal struct RecordEntry : IRecord
    {
        private RecordStorage storage;
        public RecordEntry Bind(int position, RecordBuffer buffer)
        {
            storage = new RecordStorage(position, buffer);
            return this;
        }
        public RecordLink Unpack()
        {
            return new RecordLink();
        }
        public static RecordRef<RecordEntry> Pack(RecordWriter writer, RecordLink link)
        {
            writer.StartTable(0);
            return new RecordRef<RecordEntry>(writer.EndTable());
        }
    }
    internal class RecordLink
    {
    }
    /// <summary>
    /// An inline struct in ExtendedView's slot 4, read back into a ComponentInfo.
    /// </summary>
    internal struct FooterRecord
    {
        public FooterRecord Bind(int position, RecordBuffer buffer)
        {
            // The struct has no fields, so nothing is read at its position.
            return this;
        }
        public ComponentInfo Unpack()
        {
            return new ComponentInfo();
        }
        public static RecordRef<FooterRecord> Pack(RecordWriter writer, ComponentInfo info)
        {
            if (info == null)
            {
                return default(RecordRef<FooterRecord>);
            }
            writer.Prep(1, 0);
            return new RecordRef<FooterRecord>(writer.Offset);
        }
    }
    internal class ComponentInfo
    {
    }
    /// <summary>
    /// An inline struct in ExtendedView's slot 3, read back into ExtraOptions.
    /// </summary>
    internal struct TrailerRecord
    {
        public TrailerRecord Bind(int position, RecordBuffer buffer)
        {
            return this;
        }
        public ExtraOptions Unpack()
        {
            return new ExtraOptions();
        }
        public static RecordRef<TrailerRecord> Pack(RecordWriter writer, ExtraOptions options)
        {
            if (options == null)
            {
                return default(RecordRef<TrailerRecord>);
            }
            writer.Prep(1, 0);
            return new RecordRef<TrailerRecord>(writer.Offset);
        }
    }
    internal class ExtraOptions
    {
    }
    internal class RecordSink
    {
        private RecordLink primary;
        private RecordLink secondary;
        private RecordLink header;
        private ExtraOptions extra;
        private ComponentInfo footer;
        public RecordLink Primary()
        {
            return primary;
        }
        public void SetPrimary(RecordLink value)
        {
            primary = value;
        }
        public RecordLink Secondary()
        {
            return secondary;
        }
        public void SetSecondary(RecordLink value)
        {
            secondary = value;
        }
        public RecordLink Header()
        {
            return header;
        }
        public void SetHeader(RecordLink value)
        {
            header = value;
        }
        public ExtraOptions Extra()
        {
            return extra;
        }
        public void SetExtra(ExtraOptions value)
        {
            extra = value;
        }
        public ComponentInfo Footer()
        {
            return footer;
        }
        public void SetFooter(ComponentInfo value)
        {
            footer = value;
        }
    }
    internal static class LookupTable
    {
        public static bool VerifyEntry(RecordReader reader, uint position)
        {
            // RecordEntry has no fields, so only the table itself is checked.
            return reader.VerifyTableStart(position) && reader.VerifyTableEnd(position);
        }
    }
}
