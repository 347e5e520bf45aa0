using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Collections.Generic;
namespace com.teldevel.cps.Runtime
{
    internal static class RuntimeBridge
    {
        private static void ReportError(int code)
        {
            CommandDispatcher dispatcher = CommandDispatcher.Instance();
            ErrorReport report = new ErrorReport();
            report.SetCode(code);
            dispatcher.Send<ErrorReportResult>(report);
        }
        /// <summary>
        /// Returns false for null, so a null assembly is not rejected here.
        /// </summary>
        private static bool IsForeignAssembly(Assembly assembly)
        {
            return assembly != null && assembly.GetName().Name.ToLower() != "wibucmnet";
        }
        public static bool IsEnabled(uint id)
        {
            CommandDispatcher dispatcher = CommandDispatcher.Instance();
            ValueHolder request = new ValueHolder();
            request.SetValue(id);
            return dispatcher.Send<FlagHolder>(request).IsSet();
        }
        private static void OnDomainUnload(object sender, EventArgs args)
        {
            ReleaseAssembly();
        }
        public static int GetLastError()
        {
            return CommandDispatcher.Instance().Send<VersionResult>(new VersionRequest()).Code();
        }
        /// <summary>
        /// Repeats the session until it succeeds or the service, given the last error code, answers
        /// that no retry should happen.
        /// </summary>
        private static bool RunSession(uint source, uint target, IntPtr output, uint size, List<byte> data)
        {
            bool retry;
            do
            {
                SessionRequest builder = new SessionRequest();
                builder.SetSource(source);
                builder.SetTarget(target);
                builder.SetData(data);
                builder.SetOutputSize(size);
                SessionRequest request = builder;
                SessionResult result = CommandDispatcher.Instance().Send<SessionResult>(request);
                // The output is copied before the status is checked, so on failure the caller's
                // buffer still holds whatever the service returned. The output must have at least
                // size bytes.
                Marshal.Copy(result.Output().ToArray(), 0, output, (int)size);
                if (result.Status() == 1u)
                {
                    return true;
                }
                int error = GetLastError();
                IntValue errorBuilder = new IntValue();
                errorBuilder.Value(error);
                IntValue errorValue = errorBuilder;
                retry = CommandDispatcher.Instance().Send<BoolObject>(errorValue).Flag();
            }
            while (retry);
            return false;
        }
        public static bool CheckLicense(uint handle)
        {
            CommandDispatcher dispatcher = CommandDispatcher.Instance();
            HandleRequest request = new HandleRequest();
            request.SetHandle(handle);
            return dispatcher.Send<HandleResult>(request).Succeeded();
        }
        private static uint ResolveHandle(uint id)
        {
            CommandDispatcher dispatcher = CommandDispatcher.Instance();
            AddressRequest request = new AddressRequest();
            request.SetId(id);
            return dispatcher.Send<AddressResult>(request).Handle();
        }
        private static Assembly apiAssembly = null;
        private static object assemblyLock = new object();
        private static bool unloadHandlerRegistered = false;
        private static object unloadLock = new object();
        public static bool ReadStatus(uint id)
        {
            CommandDispatcher dispatcher = CommandDispatcher.Instance();
            StatusRequest request = new StatusRequest();
            request.SetId(id);
            return dispatcher.Send<StatusResult>(request).Result();
        }
        /// <summary>
        /// The session runs inside MemoryMover.ReadFiltered through CodeMoveContext.OnMove. Success is read
        /// back from the context, because ReadFiltered returns only the moved value.
        /// </summary>
        public static uint InvokeCodeMoving<In, Out>(uint source, uint target, ref In input, ref Out output) where Out : struct
        {
            CodeMoveContext<In, Out> context = new CodeMoveContext<In, Out>();
            context.sourceAddress = source;
            context.targetAddress = target;
            context.buffer = MemoryMover.Default.ToBytes(input);
            context.succeeded = false;
            output = MemoryMover.Default.ReadFiltered<Out>(context.OnMove);
            if (!context.succeeded)
            {
                // A failed session is raised as an exception rather than returned, so the return
                // value is always 1 when the method returns.
                throw new InvalidProgramException("CodeMoving failed");
            }
            return 1u;
        }
        /// <summary>
        /// A null assembly means "use whatever is already loaded": it succeeds only if an API
        /// assembly is bound, and in that case it does not reset the reported error. A different
        /// assembly replaces the bound one, and the old one is released first.
        /// </summary>
        private static bool EnsureApiAssembly(Assembly assembly)
        {
            lock (assemblyLock)
            {
                if (assembly == null)
                {
                    if (apiAssembly == null)
                    {
                        ReportError(-25);
                        return false;
                    }
                    return true;
                }
                if (apiAssembly != assembly)
                {
                    if (assembly != null && apiAssembly != null)
                    {
                        // The old binding is released before the new one is initialised, so the
                        // service never holds two API infos at once.
                        ReleaseAssembly();
                        apiAssembly = null;
                    }
                    // On failure apiAssembly stays null, or stays the old assembly if none was
                    // bound. InitializeApi has already reported the error code.
                    if (!InitializeApi(assembly))
                    {
                        return false;
                    }
                    apiAssembly = assembly;
                    // The unload handler is registered only once a binding exists, so
                    // ReleaseAssembly runs when the domain goes away.
                    RegisterUnloadHandler();
                }
            }
            // Clears the reported error after a successful bind. This is done outside the lock
            // because it only talks to the dispatcher.
            ReportError(0);
            return true;
        }
        public static bool IsFeatureEnabled(uint slot)
        {
            CommandDispatcher dispatcher = CommandDispatcher.Instance();
            SlotStatusRequest request = new SlotStatusRequest();
            request.SetSlot(slot);
            return dispatcher.Send<SlotStatusResult>(request).IsEnabled();
        }
        /// <summary>
        /// Assembly names are compared case-insensitively with the CodeMeter .NET API name. A null
        /// assembly is not treated as foreign and falls through to the currently bound one.
        /// </summary>
        public static object ResolveEntry(uint id, Assembly assembly)
        {
            if (IsForeignAssembly(assembly))
            {
                ReportError(-25);
                return null;
            }
            if (!EnsureApiAssembly(assembly))
            {
                return null;
            }
            uint handle = ResolveHandle(id);
            // A handle of 0 from the service means no entry, and null is returned without
            // reporting an error.
            if (handle == 0u)
            {
                return null;
            }
            return CreateSysEntry(handle, apiAssembly);
        }
        private static void UnregisterUnloadHandler()
        {
            lock (unloadLock)
            {
                if (unloadHandlerRegistered)
                {
                    AppDomain.CurrentDomain.DomainUnload -= new EventHandler(OnDomainUnload);
                    unloadHandlerRegistered = false;
                }
            }
        }
        /// <summary>
        /// Unlike RunSession, this makes one attempt. input and output are overwritten only when
        /// the status is 1, and the raw status is returned for the caller to interpret.
        /// </summary>
        public static uint ExchangeData<In, Out>(uint source, uint target, ref In input, ref Out output)
        {
            NativeStructBuffer<In> inputBuffer = new NativeStructBuffer<In>(input);
            NativeStructBuffer<Out> outputBuffer = new NativeStructBuffer<Out>();
            SessionRequest builder = new SessionRequest();
            builder.SetSource(source);
            builder.SetTarget(target);
            builder.SetData(new List<byte>(inputBuffer.ToBytes()));
            // The service is told the unmanaged size of Out so its reply can be read back as one
            // Out value.
            builder.SetOutputSize((uint)outputBuffer.SizeOf());
            SessionRequest request = builder;
            SessionResult result = CommandDispatcher.Instance().Send<SessionResult>(request);
            if (result.Status() == 1u)
            {
                input = new NativeStructBuffer<In>(result.Input().ToArray()).ReadValue();
                output = new NativeStructBuffer<Out>(result.Output().ToArray()).ReadValue();
            }
            return result.Status();
        }
        /// <summary>
        /// Writes a 4-byte length prefix followed by UTF-16 characters at destination. The prefix
        /// holds the full string length, but at most maxLength characters are copied. For example,
        /// "abcde" with maxLength 3 gives a prefix of 5 and 6 bytes of character data. Null text
        /// leaves the destination untouched.
        /// </summary>
        public static unsafe void WriteString(void* destination, string text, int maxLength)
        {
            if (text == null)
            {
                return;
            }
            int length = text.Length;
            *(int*)destination = length;
            byte* chars = (byte*)destination + 4;
            length = Math.Min(length, maxLength);
            fixed (void* source = text)
            {
                // The destination capacity is maxLength * 2 bytes, so the caller must reserve 4 +
                // maxLength * 2 bytes.
                Buffer.MemoryCopy(source, chars, maxLength * 2, length * 2);
            }
        }
        public static bool IsAccessAllowed(uint id, ushort access)
        {
            CommandDispatcher dispatcher = CommandDispatcher.Instance();
            UintObject request = new UintObject();
            request.Value(id);
            request.ShortValue(access);
            return dispatcher.Send<FlagObject>(request).Flag();
        }
        /// <summary>
        /// The entry type comes from the bound API assembly, not from a compile-time reference, so
        /// the public field "handle" is set by reflection.
        /// </summary>
        private static object CreateSysEntry(uint handle, Assembly assembly)
        {
            Type entryType = assembly.GetType("CodeMeter.HCMSysEntry");
            object entry = Activator.CreateInstance(entryType);
            entryType.GetField("handle").SetValue(entry, handle);
            return entry;
        }
        private static void RegisterUnloadHandler()
        {
            lock (unloadLock)
            {
                if (!unloadHandlerRegistered)
                {
                    AppDomain.CurrentDomain.DomainUnload += new EventHandler(OnDomainUnload);
                    unloadHandlerRegistered = true;
                }
            }
        }
        /// <summary>
        /// Errors -23 mean the API type or its public instance CmAPIInfo method is missing. The
        /// info object is expected to be a boxed IntPtr, and it is passed on as a 64-bit value.
        /// </summary>
        private static bool InitializeApi(Assembly assembly)
        {
            Type apiType = assembly.GetType("CodeMeter.Api");
            if (apiType == null)
            {
                ReportError(-23);
                return false;
            }
            MethodInfo infoMethod = apiType.GetMethod("CmAPIInfo", BindingFlags.Instance | BindingFlags.Public);
            if (infoMethod == null)
            {
                ReportError(-23);
                return false;
            }
            object api = Activator.CreateInstance(apiType);
            object info = infoMethod.Invoke(api, new object[0]);
            CommandDispatcher dispatcher = CommandDispatcher.Instance();
            InfoRequest request = new InfoRequest();
            request.SetApiInfo((ulong)((IntPtr)info).ToInt64());
            return dispatcher.Send<InfoResult>(request).Succeeded();
        }
        /// <summary>
        /// The binding is dropped only if the service confirms the release. The unload handler is
        /// removed either way, so a failed release on unload is not retried.
        /// </summary>
        public static bool ReleaseAssembly()
        {
            bool released;
            lock (assemblyLock)
            {
                released = CommandDispatcher.Instance().Send<ReleaseResult>(new ReleaseRequest()).Succeeded();
                if (released)
                {
                    apiAssembly = null;
                }
            }
            // This is called outside assemblyLock. It takes only unloadLock, so the two locks are
            // never held together.
            UnregisterUnloadHandler();
            return released;
        }
        /// <summary>
        /// Carries the session parameters into the MemoryMover callback. succeeded records the last
        /// result of OnMove.
        /// </summary>
        private sealed class CodeMoveContext<In, Out> where Out : struct
        {
            public bool succeeded;
            public uint sourceAddress;
            public uint targetAddress;
            public List<byte> buffer;
            internal bool OnMove(IntPtr output, uint size)
            {
                succeeded = RunSession(sourceAddress, targetAddress, output, size, buffer);
                return succeeded;
            }
        }
    }
    /// <summary>
    /// A table record with one uint field in slot 0. Field offset 4 is the first vtable entry after
    /// the two 2-byte vtable headers, so slot n is read at 4 + 2n.
    /// </summary>
    internal struct RecordView : IRecord
    {
        private RecordStorage storage;
        public static RecordRef<RecordView> CreateFromBuilder(RecordWriter writer, ValueHolder holder)
        {
            if (holder == null)
            {
                return default(RecordRef<RecordView>);
            }
            // A null holder yields a default reference, which callers must treat as "no record".
            return Wrap(writer, holder.GetValue());
        }
        public void CopyTo(ValueHolder holder)
        {
            holder.SetValue(Length());
        }
        public static RecordView ReadFrom(RecordBuffer buffer)
        {
            return ReadRecord(buffer, default(RecordView));
        }
        public static void Initialize()
        {
            Diagnostics2.EnsureCompatible();
        }
        public uint Length()
        {
            int offset = storage.GetFieldOffset(4);
            // An offset of 0 means the field was not stored. Writing 0 is omitted as the default,
            // so an absent field and a stored 0 both read as 0.
            if (offset == 0)
            {
                return 0u;
            }
            return storage.Buffer().ReadUInt32(offset + storage.Position());
        }
        public RecordBuffer GetBuffer()
        {
            return storage.Buffer();
        }
        public static RecordRef<RecordView> CreateReference(RecordWriter writer)
        {
            return new RecordRef<RecordView>(writer.EndTable());
        }
        public ValueHolder ToBuilder()
        {
            ValueHolder holder = new ValueHolder();
            CopyTo(holder);
            return holder;
        }
        /// <summary>
        /// This can only overwrite a field that is already present in the buffer. If the field was
        /// omitted as default, false is returned and nothing is written.
        /// </summary>
        public bool TryWriteLength(uint value)
        {
            int offset = storage.GetFieldOffset(4);
            if (offset != 0)
            {
                storage.Buffer().WriteUInt32(offset + storage.Position(), value);
                return true;
            }
            return false;
        }
        public static RecordView ReadRecord(RecordBuffer buffer, RecordView view)
        {
            // The first int32 at the buffer position is the root table offset, relative to that
            // position.
            return view.Bind(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public static RecordRef<RecordView> Wrap(RecordWriter writer, uint value)
        {
            writer.StartTable(1);
            WriteOffset(writer, value);
            return CreateReference(writer);
        }
        public RecordView Bind(int position, RecordBuffer buffer)
        {
            SetStorage(position, buffer);
            return this;
        }
        public static void WriteOffset(RecordWriter writer, uint value)
        {
            writer.AddUInt32(0, value, 0u);
        }
        public void SetStorage(int position, RecordBuffer buffer)
        {
            storage = new RecordStorage(position, buffer);
        }
        public static void WriteEmptyHeader(RecordWriter writer)
        {
            writer.StartTable(1);
        }
    }
    internal class ValueHolder
    {
        private uint value;
        public ValueHolder()
        {
            SetValue(0u);
        }
        public uint GetValue()
        {
            return value;
        }
        public void SetValue(uint newValue)
        {
            value = newValue;
        }
    }
    internal static class BlockValidator
    {
        /// <summary>
        /// Checks that slot 0, if present, is a 4-byte field aligned to 4, matching the uint in
        /// RecordView.
        /// </summary>
        public static bool IsValidBlock(RecordReader reader, uint position)
        {
            return reader.VerifyTableStart(position) && reader.VerifyField(position, 4, 4ul, 4ul, false) && reader.VerifyTableEnd(position);
        }
    }
    internal struct FlagView : IRecord
    {
        private RecordStorage storage;
        public static RecordRef<FlagView> CreateFromFlag(RecordWriter writer, FlagHolder holder)
        {
            if (holder == null)
            {
                return default(RecordRef<FlagView>);
            }
            return CreateWithFlag(writer, holder.IsSet());
        }
        public static RecordRef<FlagView> CreateWithFlag(RecordWriter writer, bool flag)
        {
            writer.StartTable(1);
            WriteFlag(writer, flag);
            return CreateReference(writer);
        }
        public static RecordRef<FlagView> CreateReference(RecordWriter writer)
        {
            return new RecordRef<FlagView>(writer.EndTable());
        }
        public void SetStorage(int position, RecordBuffer buffer)
        {
            storage = new RecordStorage(position, buffer);
        }
        public bool Flag()
        {
            // Slot 0. A missing field reads as false, which is also the default omitted at write
            // time.
            int offset = storage.GetFieldOffset(4);
            if (offset == 0)
            {
                return false;
            }
            return storage.Buffer().ReadByte(offset + storage.Position()) != 0;
        }
        public void CopyFlagTo(FlagHolder holder)
        {
            holder.SetIsSet(Flag());
        }
        public static FlagView ReadFrom(RecordBuffer buffer)
        {
            return ReadFromAt(buffer, default(FlagView));
        }
        public static FlagView ReadFromAt(RecordBuffer buffer, FlagView view)
        {
            return view.Attach(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public RecordBuffer GetBuffer()
        {
            return storage.Buffer();
        }
        public FlagHolder ToFlagHolder()
        {
            FlagHolder holder = new FlagHolder();
            CopyFlagTo(holder);
            return holder;
        }
        public FlagView Attach(int position, RecordBuffer buffer)
        {
            SetStorage(position, buffer);
            return this;
        }
        public static void WriteFlag(RecordWriter writer, bool flag)
        {
            writer.AddBool(0, flag, false);
        }
        public static void Initialize()
        {
            Diagnostics2.EnsureCompatible();
        }
        /// <summary>
        /// Like TryWriteLength, this works only if the flag was stored. A false flag written as the
        /// default is absent and cannot be set afterwards.
        /// </summary>
        public bool TryWriteFlag(bool flag)
        {
            int offset = storage.GetFieldOffset(4);
            if (offset != 0)
            {
                storage.Buffer().WriteByte(offset + storage.Position(), (byte)(flag != false ? 1 : 0));
                return true;
            }
            return false;
        }
        public static void Reset(RecordWriter writer)
        {
            writer.StartTable(1);
        }
    }
    internal class FlagHolder
    {
        private bool isSet;
        public bool IsSet()
        {
            return isSet;
        }
        public void SetIsSet(bool value)
        {
            isSet = value;
        }
        public FlagHolder()
        {
            SetIsSet(false);
        }
    }
    internal static class IndexValidator
    {
        public static bool IsValidIndex(RecordReader reader, uint position)
        {
            // Checks that slot 0, if present, is a 1-byte field, matching the bool in FlagView.
            return reader.VerifyTableStart(position) && reader.VerifyField(position, 4, 1ul, 1ul, false) && reader.VerifyTableEnd(position);
        }
    }
    internal struct OptionalView : IRecord
    {
        private RecordStorage storage;
        public static RecordRef<OptionalView> CreateEmpty(RecordWriter writer)
        {
            return new RecordRef<OptionalView>(writer.EndTable());
        }
        public static RecordRef<OptionalView> WriteOptional(RecordWriter writer, RecordRef<RecordEntry> entry)
        {
            writer.StartTable(1);
            WriteSlot(writer, entry);
            return CreateEmpty(writer);
        }
        /// <summary>
        /// Slot 0 holds an offset to a nested entry, which is followed through ResolveIndirect. An
        /// absent slot gives null.
        /// </summary>
        public RecordEntry? OptionalPart()
        {
            int offset = storage.GetFieldOffset(4);
            if (offset == 0)
            {
                return default(RecordEntry?);
            }
            RecordEntry entry;
            entry = default(RecordEntry);
            return new RecordEntry?(entry.Bind(storage.ResolveIndirect(offset + storage.Position()), storage.Buffer()));
        }
        public OptionalHolder CreateTarget()
        {
            OptionalHolder holder = new OptionalHolder();
            CopyTo(holder);
            return holder;
        }
        public static void Initialize()
        {
            Diagnostics2.EnsureCompatible();
        }
        public OptionalView Bind(int position, RecordBuffer buffer)
        {
            SetStorage(position, buffer);
            return this;
        }
        public void SetStorage(int position, RecordBuffer buffer)
        {
            storage = new RecordStorage(position, buffer);
        }
        public static void WriteEmptyHeader(RecordWriter writer)
        {
            writer.StartTable(1);
        }
        public static OptionalView ReadFrom(RecordBuffer buffer, OptionalView view)
        {
            return view.Bind(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public void CopyTo(OptionalHolder holder)
        {
            holder.SetValue(OptionalPart().HasValue ? OptionalPart().Value.Unpack() : null);
        }
        public static void WriteSlot(RecordWriter writer, RecordRef<RecordEntry> entry)
        {
            writer.AddOffset(0, entry.Value, 0);
        }
        public RecordBuffer GetBuffer()
        {
            return storage.Buffer();
        }
        /// <summary>
        /// The nested entry is packed before WriteOptional starts the outer table, because a table
        /// cannot be built while another is open. A null value writes a default reference.
        /// </summary>
        public static RecordRef<OptionalView> ReadOptional(RecordWriter writer, OptionalHolder holder)
        {
            if (holder == null)
            {
                return default(RecordRef<OptionalView>);
            }
            RecordRef<RecordEntry> entry, packed;
            if (holder.Value() != null)
            {
                packed = RecordEntry.Pack(writer, holder.Value());
            }
            else
            {
                RecordRef<RecordEntry> empty;
                empty = default(RecordRef<RecordEntry>);
                packed = empty;
            }
            entry = packed;
            return WriteOptional(writer, entry);
        }
        public static OptionalView Read(RecordBuffer buffer)
        {
            return ReadFrom(buffer, default(OptionalView));
        }
    }
    internal class OptionalHolder
    {
        private RecordLink value;
        public void SetValue(RecordLink link)
        {
            value = link;
        }
        public OptionalHolder()
        {
            SetValue(null);
        }
        public RecordLink Value()
        {
            return value;
        }
    }
    internal static class RangeValidator
    {
        public static bool IsValidRange(RecordReader reader, uint position)
        {
            // Checks that slot 0, if present, is a nested table verified by
            // LookupTable.VerifyEntry.
            return reader.VerifyTableStart(position) && reader.VerifyTable(position, 4, new LookupKey(LookupTable.VerifyEntry), false) && reader.VerifyTableEnd(position);
        }
    }
    /// <summary>
    /// A five-slot table: primary (slot 0, offset 4), secondary (slot 1, offset 6), header (slot 2,
    /// offset 8), extra struct (slot 3, offset 10) and footer struct (slot 4, offset 12).
    /// </summary>
    internal struct ExtendedView : IRecord
    {
        private RecordStorage storage;
        public RecordBuffer GetBuffer()
        {
            return storage.Buffer();
        }
        /// <summary>
        /// Absent parts are passed to the sink as null.
        /// </summary>
        public void WriteAll(RecordSink sink)
        {
            sink.SetPrimary(Primary().HasValue ? Primary().Value.Unpack() : null);
            sink.SetSecondary(Secondary().HasValue ? Secondary().Value.Unpack() : null);
            sink.SetHeader(Header().HasValue ? Header().Value.Unpack() : null);
            sink.SetExtra(Extra().HasValue ? Extra().Value.Unpack() : null);
            sink.SetFooter(Footer().HasValue ? Footer().Value.Unpack() : null);
        }
        public static void WriteBody(RecordWriter writer, RecordRef<RecordEntry> entry)
        {
            writer.AddOffset(2, entry.Value, 0);
        }
        public FooterRecord? Footer()
        {
            int offset = storage.GetFieldOffset(12);
            if (offset == 0)
            {
                return default(FooterRecord?);
            }
            FooterRecord record;
            record = default(FooterRecord);
            // Struct fields are stored inline, so the field position is used directly instead of
            // being resolved through ResolveIndirect.
            return new FooterRecord?(record.Bind(offset + storage.Position(), storage.Buffer()));
        }
        public RecordEntry? Header()
        {
            int offset = storage.GetFieldOffset(8);
            if (offset == 0)
            {
                return default(RecordEntry?);
            }
            RecordEntry entry;
            entry = default(RecordEntry);
            return new RecordEntry?(entry.Bind(storage.ResolveIndirect(offset + storage.Position()), storage.Buffer()));
        }
        public static ExtendedView ReadFrom(RecordBuffer buffer)
        {
            return Bind(buffer, default(ExtendedView));
        }
        /// <summary>
        /// The three nested entries are packed before Build opens the outer table. The extra and
        /// footer structs are written inline inside the open table instead.
        /// </summary>
        public static RecordRef<ExtendedView> Wrap(RecordWriter writer, RecordSink sink)
        {
            if (sink == null)
            {
                return default(RecordRef<ExtendedView>);
            }
            // A null part becomes a default reference, so that slot stays empty.
            RecordRef<RecordEntry> primary, secondary, header, empty, primaryRef;
            if (sink.Primary() != null)
            {
                primaryRef = RecordEntry.Pack(writer, sink.Primary());
            }
            else
            {
                empty = default(RecordRef<RecordEntry>);
                primaryRef = empty;
            }
            primary = primaryRef;
            RecordRef<RecordEntry> secondaryRef;
            if (sink.Secondary() != null)
            {
                secondaryRef = RecordEntry.Pack(writer, sink.Secondary());
            }
            else
            {
                empty = default(RecordRef<RecordEntry>);
                secondaryRef = empty;
            }
            secondary = secondaryRef;
            RecordRef<RecordEntry> headerRef;
            if (sink.Header() != null)
            {
                headerRef = RecordEntry.Pack(writer, sink.Header());
            }
            else
            {
                empty = default(RecordRef<RecordEntry>);
                headerRef = empty;
            }
            header = headerRef;
            return Build(writer, primary, secondary, header, sink.Extra(), sink.Footer());
        }
        public static void WriteHeader(RecordWriter writer, RecordRef<RecordEntry> entry)
        {
            writer.AddOffset(1, entry.Value, 0);
        }
        public static RecordRef<ExtendedView> CreateRef(RecordWriter writer)
        {
            return new RecordRef<ExtendedView>(writer.EndTable());
        }
        public static void WriteFooterRef(RecordWriter writer, RecordRef<FooterRecord> footer)
        {
            writer.AddStruct(4, footer.Value, 0);
        }
        public static void Initialize()
        {
            Diagnostics2.EnsureCompatible();
        }
        public RecordSink CreateWriter()
        {
            RecordSink sink = new RecordSink();
            WriteAll(sink);
            return sink;
        }
        public void SetStorage(int position, RecordBuffer buffer)
        {
            storage = new RecordStorage(position, buffer);
        }
        public static ExtendedView Bind(RecordBuffer buffer, ExtendedView view)
        {
            return view.Attach(buffer.ReadInt32(buffer.Position()) + buffer.Position(), buffer);
        }
        public RecordEntry? Secondary()
        {
            int offset = storage.GetFieldOffset(6);
            if (offset == 0)
            {
                return default(RecordEntry?);
            }
            RecordEntry entry;
            entry = default(RecordEntry);
            return new RecordEntry?(entry.Bind(storage.ResolveIndirect(offset + storage.Position()), storage.Buffer()));
        }
        public RecordEntry? Primary()
        {
            int offset = storage.GetFieldOffset(4);
            if (offset == 0)
            {
                return default(RecordEntry?);
            }
            RecordEntry entry;
            entry = default(RecordEntry);
            return new RecordEntry?(entry.Bind(storage.ResolveIndirect(offset + storage.Position()), storage.Buffer()));
        }
        public static void Reset(RecordWriter writer)
        {
            writer.StartTable(5);
        }
        public static void WriteFirst(RecordWriter writer, RecordRef<RecordEntry> entry)
        {
            writer.AddOffset(0, entry.Value, 0);
        }
        public static RecordRef<ExtendedView> Build(RecordWriter writer, RecordRef<RecordEntry> primary, RecordRef<RecordEntry> secondary, RecordRef<RecordEntry> header, ExtraOptions extra, ComponentInfo footer)
        {
            // The structs are added first, immediately after being packed, because inline structs
            // must be written inside the open table. Note that header goes to slot 2 and secondary
            // to slot 1, matching the readers at offsets 8 and 6.
            writer.StartTable(5);
            WriteFooterRef(writer, FooterRecord.Pack(writer, footer));
            WriteExtra(writer, TrailerRecord.Pack(writer, extra));
            WriteBody(writer, header);
            WriteHeader(writer, secondary);
            WriteFirst(writer, primary);
            return CreateRef(writer);
        }
        public static void WriteExtra(RecordWriter writer, RecordRef<TrailerRecord> trailer)
        {
            writer.AddStruct(3, trailer.Value, 0);
        }
        public ExtendedView Attach(int position, RecordBuffer buffer)
        {
            SetStorage(position, buffer);
            return this;
        }
        public TrailerRecord? Extra()
        {
            int offset = storage.GetFieldOffset(10);
            if (offset == 0)
            {
                return default(TrailerRecord?);
            }
            TrailerRecord record;
            record = default(TrailerRecord);
            return new TrailerRecord?(record.Bind(offset + storage.Position(), storage.Buffer()));
        }
    }
}
