using System;
using System.Runtime.InteropServices;
using System.Buffers;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;

namespace App.Twain
{
    internal static class NativeMarshal
    {
        /// <summary>
        /// Packs one 16-bit value with its type tag into locked global memory, shaped as a
        /// single-value capability container.
        /// </summary>
        public static IntPtr AllocStructPtr(global::App.ConcurrencyDemo.ValueType itemType, short value)
        {
            IntPtr handle = GlobalMemory.Allocate(Marshal.SizeOf<global::App.ConcurrencyDemo.OneValueInt16>());
            IntPtr pointer = GlobalMemory.Lock(handle);
            try
            {
                // Passing false for the last argument skips freeing any old contents at the
                // target, since the block has only just been allocated. The block is unlocked,
                // not freed: the caller hands the handle to the source and frees it afterwards.
                Marshal.StructureToPtr(new global::App.ConcurrencyDemo.OneValueInt16
                {
                    ItemType = (ushort)itemType,
                    Item = value
                }, pointer, false);
                return handle;
            }
            finally
            {
                GlobalMemory.Unlock(handle);
            }
        }

        /// <summary>
        /// Same layout as the 16-bit overload, but the item is a 32-bit fixed-point value.
        /// </summary>
        public static IntPtr AllocStructPtr(global::App.ConcurrencyDemo.ValueType itemType, global::App.ConcurrencyDemo.FixedPoint32 value)
        {
            IntPtr handle = GlobalMemory.Allocate(Marshal.SizeOf<global::App.ConcurrencyDemo.OneValueFix32>());
            IntPtr pointer = GlobalMemory.Lock(handle);
            try
            {
                Marshal.StructureToPtr(new global::App.ConcurrencyDemo.OneValueFix32
                {
                    ItemType = (ushort)itemType,
                    Item = value
                }, pointer, false);
                return handle;
            }
            finally
            {
                GlobalMemory.Unlock(handle);
            }
        }
    }
}
