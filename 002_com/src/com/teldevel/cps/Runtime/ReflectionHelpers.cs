/*
 * Reads fields and properties by name through reflection and converts structs to raw bytes;
 * GetModulePointer builds on GetFieldValue to reach the native pointer behind a Module.
 */
using System.Reflection;
using System;
using System.Runtime.InteropServices;

namespace com.teldevel.cps.Runtime
{
    internal class ReflectionHelpers
    {
        public static nint GetModulePointer(Module m)
        {
            // m_ptr may hold the pointer itself or a RuntimeModule object whose m_pData field
            // holds it; any other type yields IntPtr.Zero, and a missing m_ptr field throws.
            var rm = GetFieldValue(m.ModuleHandle, "m_ptr");
            if (rm == null)
            {
                throw new Exception("Could not find m_ptr field of module " + m);
            }

            if (rm is IntPtr ptr)
            {
                return ptr;
            }

            if (rm.GetType().ToString() == "System.Reflection.RuntimeModule")
            {
                return (nint)GetFieldValue(rm, "m_pData");
            }

            return IntPtr.Zero;
        }

        public static object GetFieldValue(object o, string field)
        {
            // Both public and non-public instance fields are searched; an absent name returns null
            // instead of throwing, so callers must check the result.
            var value = o.GetType()
                .GetField(field, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);
            if (value == null)
            {
                return value;
            }

            return value.GetValue(o);
        }

        public static Module GetCurrentModule()
        {
            return MethodBase.GetCurrentMethod().Module;
        }

        public static object GetPropertyValue(object o, string prop)
        {
            var value = o.GetType().GetProperty(prop,
                BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance);

            if (value == null)
            {
                return value;
            }

            return value.GetValue(o);
        }

        public static byte[] StructToBytes(object obj)
        {
            var num = Marshal.SizeOf(obj);
            var array = new byte[num];
            // The object is marshalled into a temporary unmanaged block of Marshal.SizeOf bytes,
            // copied out into the array, and the block is then freed.
            var intPtr = Marshal.AllocHGlobal(num);
            Marshal.StructureToPtr(obj, intPtr, false);
            Marshal.Copy(intPtr, array, 0, num);
            Marshal.FreeHGlobal(intPtr);
            return array;
        }
    }
}
