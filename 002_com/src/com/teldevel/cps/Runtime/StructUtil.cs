/*
 * Copies values between managed objects and unmanaged memory using a layout computed here.
 * MemoryMover holds the alignments used for 2-, 4- and 8-byte primitives. GetLayout gives each
 * primitive a fixed size and builds a struct's layout by appending its instance fields through
 * TypeLayout, which tracks the running size, the overall alignment and each child's offset. Reads
 * and writes dispatch on the value's runtime type to Marshal calls of matching width and hand
 * non-primitives to ls and ld. ReadFiltered and ToBytes run their work inside lp, which supplies a
 * position and a size.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;
using System.Runtime.InteropServices;

namespace com.teldevel.cps.Runtime
{
  internal partial struct MemoryMover
  {
    internal byte Int16Align() => this.int16Align;

    internal byte Int32Align() => this.int32Align;

    internal byte Int64Align() => this.int64Align;

    /// <summary>
    /// Natural alignment: each primitive aligns to its own size of 2, 4 or 8 bytes.
    /// </summary>
    internal static readonly MemoryMover Default = new MemoryMover(2, 4, 8);

    private readonly byte int16Align;

    private readonly byte int32Align;

    private readonly byte int64Align;

    /// <summary>
    /// Each alignment is checked before it is stored, so a value that is not a power of two throws
    /// ArgumentException naming that field.
    /// </summary>
    internal MemoryMover(byte int16, byte int32, byte int64)
    {
      CheckAlignment(int16, "int16Align");
      this.int16Align = int16;
      CheckAlignment(int32, "int32Align");
      this.int32Align = int32;
      CheckAlignment(int64, "int64Align");
      this.int64Align = int64;
    }

    /// <summary>
    /// Boxes a default T so that ReadPrimitive can choose a reader by runtime type and replace the
    /// box through the ref. A primitive is swapped for the value read, while a struct goes to ls
    /// with T's layout.
    /// </summary>
    internal T ReadStruct<T>(IntPtr i) where T : struct
    {
      object src = (object) new T();
      TypeLayout layout = this.GetLayout(typeof (T));
      this.ReadPrimitive(ref src, i, layout);
      return (T) src;
    }

    /// <summary>
    /// The struct is copied into self because a lambda inside a struct method cannot capture this.
    /// When h rejects the position and size, the result is default(T); otherwise T is read at that
    /// position.
    /// </summary>
    internal T ReadFiltered<T>(Func<IntPtr, uint, bool> h) where T : struct
    {
      MemoryMover self = this;
      return this.lp<T, T>((Func<IntPtr, int, T>) ((pos, size) => !h(pos, (uint) size) ? default (T) : self.ReadStruct<T>(pos)));
    }

    /// <summary>
    /// The layout comes from the static type T, while WritePrimitive picks the writer from the
    /// boxed value's runtime type.
    /// </summary>
    internal void WriteValue<T>(T v, IntPtr i)
    {
      TypeLayout layout = this.GetLayout(typeof (T));
      this.WritePrimitive((object) v, i, layout);
    }

    /// <summary>
    /// Writes the value at the position lp supplies, then copies size bytes back into a new list,
    /// so the bytes follow this mover's layout.
    /// </summary>
    internal List<byte> ToBytes<T>(T v)
    {
      MemoryMover self = this;
      return this.lp<T, List<byte>>((Func<IntPtr, int, List<byte>>)delegate(IntPtr pos, int size)
            {
            byte[] destination = new byte[size];
            self.WriteValue<T>(v, pos);
            Marshal.Copy(pos, destination, 0, size);
            return ((IEnumerable<byte>)destination).ToList<byte>();
            });
    }

    private void WriteByte(byte a, IntPtr i) => Marshal.WriteByte(i, a);

    private void WriteSByte(sbyte a, IntPtr i) => this.WriteByte((byte) a, i);

    private void WriteChar(char a, IntPtr i) => Marshal.WriteInt16(i, a);

    /// <summary>
    /// true is stored as 1 and false as 0.
    /// </summary>
    private void WriteBoolean(bool a, IntPtr i) => this.WriteByte(Convert.ToByte(a), i);

    private void WriteInt16(short a, IntPtr i) => Marshal.WriteInt16(i, a);

    /// <summary>
    /// Unsigned values reuse the signed writer of the same width by keeping the bits: ushort 65535
    /// becomes short -1, which stores the same bytes FF FF.
    /// </summary>
    private void WriteUInt16(ushort a, IntPtr i) => this.WriteInt16((short) a, i);

    private void WriteInt32(int a, IntPtr i) => Marshal.WriteInt32(i, a);

    private void WriteUInt32(uint a, IntPtr i) => this.WriteInt32((int) a, i);

    private void WriteInt64(long a, IntPtr i) => Marshal.WriteInt64(i, a);

    private void WriteUInt64(ulong a, IntPtr i) => this.WriteInt64((long) a, i);

    internal void ReadByte(ref object d, IntPtr i) => d = (object) Marshal.ReadByte(i);

    private void ReadSByte(ref object d, IntPtr i) => d = (object) (sbyte) Marshal.ReadByte(i);

    /// <summary>
    /// Any nonzero byte reads back as true.
    /// </summary>
    private void ReadBoolean(ref object d, IntPtr i) => d = (object) Convert.ToBoolean(Marshal.ReadByte(i));

    private void ReadInt16(ref object d, IntPtr i) => d = (object) Marshal.ReadInt16(i);

    /// <summary>
    /// The signed result is reinterpreted, so the bytes FF FF read back as 65535.
    /// </summary>
    private void ReadUInt16(ref object d, IntPtr i) => d = (object) (ushort) Marshal.ReadInt16(i);

    private void ReadChar(ref object d, IntPtr i) => d = (object) (char) Marshal.ReadInt16(i);

    private void ReadInt32(ref object d, IntPtr i) => d = (object) Marshal.ReadInt32(i);

    private void ReadUInt32(ref object d, IntPtr i) => d = (object) (uint) Marshal.ReadInt32(i);

    private void ReadInt64(ref object d, IntPtr i) => d = (object) Marshal.ReadInt64(i);

    private void ReadUInt64(ref object d, IntPtr i) => d = (object) (ulong) Marshal.ReadInt64(i);

    /// <summary>
    /// Single-byte types always align to 1, whatever alignments the mover holds.
    /// </summary>
    private TypeLayout ByteLayout() => new TypeLayout(1U, (byte) 1);

    private TypeLayout Int16Layout() => new TypeLayout(2U, this.Int16Align());

    private TypeLayout Int32Layout() => new TypeLayout(4U, this.Int32Align());

    private TypeLayout Int64Layout() => new TypeLayout(8U, this.Int64Align());

    /// <summary>
    /// Matching is by full type name. Listed primitives get fixed layouts, and every other type is
    /// laid out as a struct from its fields.
    /// </summary>
    internal TypeLayout GetLayout(Type c)
    {
      switch (c.FullName)
      {
        case "System.Byte":
        case "System.Boolean":
        case "System.SByte":
          return this.ByteLayout();
        case "System.Char":
        case "System.Int16":
        case "System.UInt16":
          return this.Int16Layout();
        case "System.Int32":
        case "System.UInt32":
          return this.Int32Layout();
        case "System.Int64":
        case "System.UInt64":
          return this.Int64Layout();
        default:
          return this.GetStructLayout(c);
      }
    }

    private uint GetAlignedSize(Type t) => this.GetLayout(t).AlignedSize();

    /// <summary>
    /// Appends each instance field in the order GetRuntimeFields returns them. Every call to
    /// GetLayout makes a new TypeLayout, so clamping one field never changes another. Example with
    /// natural alignment and Pack 0, fields byte then int: the byte sits at offset 0, the int is
    /// aligned up to offset 4, and the result has size 8 and alignment 4.
    /// </summary>
    private TypeLayout GetStructLayout(Type t)
    {
      TypeLayout applyIn = TypeLayout.CreateEmpty();
      byte pack = (byte) t.StructLayoutAttribute.Pack;
      foreach (FieldInfo runtimeField in MemoryMover.InstanceFields(t))
      {
        TypeLayout c = this.GetLayout(runtimeField.FieldType);
        // Caps the field's alignment at the struct's Pack; a Pack of 0 leaves it unchanged.
        c.ClampAlignment(pack);
        applyIn.Append(c);
      }
      // The declared Size can only enlarge the layout, never shrink it, so a Size of 0 has no
      // effect.
      applyIn.EnsureMinSize((uint) t.StructLayoutAttribute.Size);
      return applyIn;
    }

    /// <summary>
    /// Only the struct case, handled by ls, uses l; the primitive readers ignore it.
    /// </summary>
    internal void ReadPrimitive(ref object d, IntPtr i, TypeLayout l)
    {
      switch (d.GetType().FullName)
      {
        case "System.Byte":
          this.ReadByte(ref d, i);
          break;
        case "System.Boolean":
          this.ReadBoolean(ref d, i);
          break;
        case "System.SByte":
          this.ReadSByte(ref d, i);
          break;
        case "System.Int16":
          this.ReadInt16(ref d, i);
          break;
        case "System.UInt16":
          this.ReadUInt16(ref d, i);
          break;
        case "System.Char":
          this.ReadChar(ref d, i);
          break;
        case "System.Int32":
          this.ReadInt32(ref d, i);
          break;
        case "System.UInt32":
          this.ReadUInt32(ref d, i);
          break;
        case "System.Int64":
          this.ReadInt64(ref d, i);
          break;
        case "System.UInt64":
          this.ReadUInt64(ref d, i);
          break;
        default:
          this.ls(ref d, i, l);
          break;
      }
    }

    /// <summary>
    /// Type patterns pick the writer; any value that is not a listed primitive goes to ld with
    /// layout l.
    /// </summary>
    private void WritePrimitive(object d, IntPtr i, TypeLayout l)
    {
      switch (d)
      {
        case byte num1:
          this.WriteByte(num1, i);
          break;
        case sbyte num2:
          this.WriteSByte(num2, i);
          break;
        case bool flag:
          this.WriteBoolean(flag, i);
          break;
        case short num3:
          this.WriteInt16(num3, i);
          break;
        case ushort num4:
          this.WriteUInt16(num4, i);
          break;
        case char c:
          this.WriteChar(c, i);
          break;
        case int num5:
          this.WriteInt32(num5, i);
          break;
        case uint num6:
          this.WriteUInt32(num6, i);
          break;
        case long num7:
          this.WriteInt64(num7, i);
          break;
        case ulong num8:
          this.WriteUInt64(num8, i);
          break;
        default:
          this.ld(d, i, l);
          break;
      }
    }

    /// <summary>
    /// a &amp; (a - 1) clears the lowest set bit, so it is zero only for a single set bit. For
    /// example, 4 &amp; 3 is 0 and passes, while 6 &amp; 5 is 4 and throws. Zero also passes, since
    /// 0 &amp; -1 is 0.
    /// </summary>
    private static void CheckAlignment(byte a, string n)
    {
      if (((int) a & (int) a - 1) != 0)
        throw new ArgumentException("The alignment is not a power of two.", n);
    }
  }

  /// <summary>
  /// A size, an alignment and a list of child layouts with their byte offsets, built up by Append.
  /// </summary>
  internal class TypeLayout
  {
    internal byte alignment;
    /// <summary>
    /// Each child layout paired with its offset from the start of this layout.
    /// </summary>
    internal List<ValueTuple<TypeLayout, uint>> children;
    internal uint Size;

    internal TypeLayout(uint sf, byte a)
    {
      this.Size = sf;
      this.alignment = a;
      this.children = new List<ValueTuple<TypeLayout, uint>>();
    }

    /// <summary>
    /// Lowers the alignment to ap when ap is smaller, and 0 means no cap. Example: an 8-aligned
    /// field under Pack 4 ends with alignment 4.
    /// </summary>
    internal void ClampAlignment(byte ap)
    {
      if ((int) ap == 0)
        return;

          this.alignment = (byte)Math.Min((int)ap, (int)this.alignment);
    }

    /// <summary>
    /// Places sU at the current size rounded up to sU's alignment, moves Size past sU's aligned
    /// size, raises the overall alignment to the larger of the two, and returns the offset.
    /// Example: with Size 1, appending a layout of size 4 and alignment 4 gives offset 4 and Size
    /// 8.
    /// </summary>
    internal uint Append(TypeLayout sU)
    {
      this.alignment = Math.Max(this.alignment, sU.alignment );
      uint apply = TypeLayout.AlignUp(this.Size, sU.alignment);
      this.Size = (uint)((int)apply + (int) sU.AlignedSize() );
      this.children.Add(new System.ValueTuple<TypeLayout, uint>(sU, apply));
      return apply;
    }

    internal void EnsureMinSize(uint sb) => this.Size = Math.Max(sb, this.Size);

    /// <summary>
    /// Rounds c up to a multiple of a, where a must be a power of two: adding a - 1 then masking
    /// off the low bits turns 5 with a = 4 into 8 and leaves 8 as 8.
    /// </summary>
    private static uint AlignUp(uint c, byte a) => (uint)((int)c + ((int)a - 1) & ~((int)a - 1));

    /// <summary>
    /// Size padded to the overall alignment, which is the space the layout takes inside a parent:
    /// Size 5 with alignment 4 gives 8.
    /// </summary>
    [System.Runtime.CompilerServices.SpecialName]
    internal uint AlignedSize() => TypeLayout.AlignUp(this.Size, this.alignment);

    /// <summary>
    /// Starting at size 0 and alignment 1 means a struct with no fields and no declared Size has an
    /// aligned size of 0.
    /// </summary>
    internal static TypeLayout CreateEmpty() => new TypeLayout(0U, (byte) 1);
  }
}
