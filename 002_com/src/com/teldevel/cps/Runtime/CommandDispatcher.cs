using System;
using System.Runtime.InteropServices;

namespace com.teldevel.cps.Runtime
{
    /// <summary>
    /// Hands RuntimeBridge's requests to the protection service, one per process. Each request is
    /// packed as a record table and passed, with its class name as the command, to the service's
    /// one export; the reply, if the service gives one, is read back into a new T. A refused
    /// request leaves T unset, so every check answers no.
    /// </summary>
    internal class CommandDispatcher
    {
        /// <summary>
        /// Returns the size of the reply written, or a negative value when the service refuses.
        /// </summary>
        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        private delegate int DispatchCall([MarshalAs(UnmanagedType.LPStr)] string command, byte[] request, int requestSize, byte[] reply, int replyCapacity);

        private const int ReplyCapacity = 65536;

        private static CommandDispatcher instance;

        private static readonly object instanceLock = new object();

        private readonly DispatchCall call;

        private CommandDispatcher(NativeLibrary.LoadedLibrary library)
        {
            if (library == null)
            {
                throw new DllNotFoundException("The protection service library 'wibuscriptprotection' could not be found.");
            }
            // The service stays loaded for the life of the process.
            library.MarkReleased();
            call = library.GetDelegate<DispatchCall>("cps_dispatch");
        }

        public static CommandDispatcher Instance()
        {
            lock (instanceLock)
            {
                if (instance == null)
                {
                    instance = new CommandDispatcher(NativeLibraryLoader.LoadProtectionLibrary());
                }
                return instance;
            }
        }

        public T Send<T>(object request) where T : new()
        {
            RecordWriter writer = new RecordWriter(64);
            writer.Finish(Pack(writer, request));
            byte[] bytes = writer.SizedByteArray();
            byte[] reply = new byte[ReplyCapacity];
            int length = call(request.GetType().Name, bytes, bytes.Length, reply, reply.Length);
            T result = new T();
            if (length > 0 && length <= reply.Length)
            {
                Read(new RecordBuffer(reply), result);
            }
            return result;
        }

        private static int Pack(RecordWriter writer, object request)
        {
            switch (request)
            {
                case ValueHolder holder:
                    return RecordView.CreateFromBuilder(writer, holder).Value;
                case IntValue value:
                    return Int32Table.CreateFromValue(writer, value).Value;
                case UintObject pair:
                    return UintTable.Pack(writer, pair).Value;
                case SessionRequest session:
                    return SessionTable.Pack(writer, session).Value;
                case InfoRequest info:
                    return UlongTable.Pack(writer, info).Value;
                default:
                    // A request without fields travels as an empty table.
                    writer.StartTable(0);
                    return writer.EndTable();
            }
        }

        private static void Read(RecordBuffer buffer, object result)
        {
            switch (result)
            {
                case FlagHolder flag:
                    FlagView.ReadFrom(buffer).CopyFlagTo(flag);
                    break;
                case ValueHolder holder:
                    RecordView.ReadFrom(buffer).CopyTo(holder);
                    break;
                case IntObject number:
                    IntTable.GetRootAs(buffer).PackInto(number);
                    break;
                case BoolObject boolean:
                    BoolTable.GetRootAs(buffer).PackInto(boolean);
                    break;
                case FlagObject flag:
                    OptionalBoolTable.GetRootAs(buffer).PackInto(flag);
                    break;
                case SessionResult session:
                    SessionReplyTable.GetRootAs(buffer).PackInto(session);
                    break;
            }
        }
    }

    internal static class dt
    {
        /// <summary>
        /// The start-up licence check: the protection service must grant the program's licence
        /// (handle 0), else the start is refused with the service's last error.
        /// </summary>
        internal static void aynZ6S8KEna2zoNC()
        {
            if (!RuntimeBridge.CheckLicense(0u))
            {
                throw new UnauthorizedAccessException("The licence check refused this program (error " + RuntimeBridge.GetLastError() + ").");
            }
        }
    }
}
