using System;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;

namespace com.teldevel.cps.Runtime
{
  internal partial struct MemoryMover
  {
    /// <summary>
    /// The instance fields of t in the order GetRuntimeFields returns them, which is the order
    /// GetStructLayout lays them out in.
    /// </summary>
    private static FieldInfo[] InstanceFields(Type t)
    {
      return System.Reflection.RuntimeReflectionExtensions.GetRuntimeFields(t).Where<FieldInfo>((Func<FieldInfo, bool>) (f => !f.IsStatic)).ToArray<FieldInfo>();
    }

    /// <summary>
    /// Lends f a block of T's aligned size, zeroed, and frees it when f returns.
    /// </summary>
    internal R lp<T, R>(Func<IntPtr, int, R> f)
    {
      int size = (int) this.GetAlignedSize(typeof (T));
      IntPtr pos = Marshal.AllocHGlobal(Math.Max(size, 1));
      try
      {
        for (int k = 0; k < size; k++)
          Marshal.WriteByte(pos, k, (byte) 0);
        return f(pos, size);
      }
      finally
      {
        Marshal.FreeHGlobal(pos);
      }
    }

    /// <summary>
    /// Reads the boxed struct d field by field at the offsets of its layout l, in the order
    /// GetStructLayout appended them.
    /// </summary>
    internal void ls(ref object d, IntPtr i, TypeLayout l)
    {
      FieldInfo[] fields = MemoryMover.InstanceFields(d.GetType());
      for (int k = 0; k < fields.Length; k++)
      {
        object value = fields[k].GetValue(d);
        this.ReadPrimitive(ref value, i + (int) l.children[k].Item2, l.children[k].Item1);
        fields[k].SetValue(d, value);
      }
    }

    /// <summary>
    /// Writes the struct d field by field at the offsets of its layout l.
    /// </summary>
    internal void ld(object d, IntPtr i, TypeLayout l)
    {
      FieldInfo[] fields = MemoryMover.InstanceFields(d.GetType());
      for (int k = 0; k < fields.Length; k++)
        this.WritePrimitive(fields[k].GetValue(d), i + (int) l.children[k].Item2, l.children[k].Item1);
    }
  }
}
