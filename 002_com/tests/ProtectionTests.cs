using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using com.teldevel.cps.Runtime;
using Xunit;

namespace ConfigMan.Tests
{
    public class ProtectionTests
    {
        [StructLayout(LayoutKind.Sequential)]
        private struct Pair { public byte B; public int I; }

        [StructLayout(LayoutKind.Sequential, Pack = 1)]
        private struct Packed { public byte B; public int I; }

        [StructLayout(LayoutKind.Sequential, Size = 16)]
        private struct Sized { public short S; }

        [StructLayout(LayoutKind.Sequential)]
        private struct Outer { public byte B; public Pair P; public ulong L; }

        [StructLayout(LayoutKind.Sequential)]
        private class Boxed { public int I; }

        [Fact]
        public void StartIsRefusedWithMessageAndExitCode1()
        {
            var previous = Console.Error;
            var error = new StringWriter();
            Console.SetError(error);
            int code;
            try
            {
                code = Program.Main();
            }
            finally
            {
                Console.SetError(previous);
            }
            Assert.Equal(1, code);
            Assert.Contains("licence check refused", error.ToString());
            Assert.Throws<UnauthorizedAccessException>(() => ProtectionInitializer.Initialize());
        }

        [Fact]
        public void EveryBridgeCallIsAnsweredNo()
        {
            Assert.False(RuntimeBridge.CheckLicense(0u));
            Assert.False(RuntimeBridge.IsEnabled(1u));
            Assert.False(RuntimeBridge.ReadStatus(1u));
            Assert.False(RuntimeBridge.IsFeatureEnabled(2u));
            Assert.False(RuntimeBridge.IsAccessAllowed(1u, 3));
            Assert.False(RuntimeBridge.ReleaseAssembly());
            Assert.Equal(0, RuntimeBridge.GetLastError());
            Assert.Null(RuntimeBridge.ResolveEntry(1u, null));
            Assert.Null(RuntimeBridge.ResolveEntry(1u, typeof(ProtectionTests).Assembly));

            // A refused exchange reports status 0 and leaves both values as they were.
            var input = new Pair { B = 1, I = 2 };
            var output = new Pair { B = 3, I = 4 };
            Assert.Equal(0u, RuntimeBridge.ExchangeData(1u, 2u, ref input, ref output));
            Assert.Equal(2, input.I);
            Assert.Equal(4, output.I);
            Assert.ThrowsAny<Exception>(() => RuntimeBridge.InvokeCodeMoving(1u, 2u, ref input, ref output));
        }

        [Fact]
        public void LoaderFindsTheStandInBesideTheProgram()
        {
            Assert.NotNull(NativeLibraryLoader.LoadProtectionLibrary());
            Assert.Null(NativeLibraryLoader.LoadLibraryByName("no_such_library"));
        }

        [Fact]
        public void LayoutFollowsAlignmentPackAndSize()
        {
            var mover = MemoryMover.Default;
            var pair = mover.GetLayout(typeof(Pair));
            Assert.Equal(8u, pair.AlignedSize());
            Assert.Equal(4, pair.alignment);
            Assert.Equal(5u, mover.GetLayout(typeof(Packed)).AlignedSize());
            Assert.Equal(16u, mover.GetLayout(typeof(Sized)).AlignedSize());
            var outer = mover.GetLayout(typeof(Outer));
            Assert.Equal(new uint[] { 0, 4, 16 }, outer.children.Select(c => c.Item2).ToArray());
            Assert.Equal(24u, outer.AlignedSize());
            Assert.Throws<ArgumentException>(() => new MemoryMover(3, 4, 8));
        }

        [Fact]
        public void StructIsWrittenAndReadBackAtLayoutOffsets()
        {
            var value = new Outer { B = 7, P = new Pair { B = 9, I = -2 }, L = 0x0102030405060708ul };
            var bytes = MemoryMover.Default.ToBytes(value).ToArray();
            Assert.Equal(24, bytes.Length);
            Assert.Equal(9, bytes[4]);
            Assert.Equal(-2, BitConverter.ToInt32(bytes, 8));
            Assert.Equal(0x0102030405060708ul, BitConverter.ToUInt64(bytes, 16));

            var read = MemoryMover.Default.ReadFiltered<Outer>((pos, size) =>
            {
                Marshal.Copy(bytes, 0, pos, (int)size);
                return true;
            });
            Assert.Equal(value, read);
            Assert.Equal(default(Outer), MemoryMover.Default.ReadFiltered<Outer>((pos, size) => false));
        }

        [Fact]
        public void StructBufferPassesOnAValueThatCannotBeMarshalled()
        {
            Assert.ThrowsAny<ArgumentException>(() => new NativeStructBuffer<Boxed>((Boxed)null!));
        }
    }
}
