// Stand-in for the game's process memory (plain stand-in, not the game): the game's native table,
// where a native is found by its hash: int count at +0, from +16 entries {uint hash; int pad; long function}.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace GameProcess
{
    /// <summary>context: +0 int argc, +4 int result, +8 the arguments, 4 bytes each (float bits for floats).</summary>
    [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
    public delegate void NativeHandler(IntPtr context);

    public static unsafe class Natives
    {
        static readonly List<NativeHandler> alive = new List<NativeHandler>();

        public static void Register(uint hash, NativeHandler handler)
        {
            Image.Map();
            alive.Add(handler);
            byte* table = (byte*)(Image.Base + Image.NativeTable);
            int i = 0;
            while (i < *(int*)table && *(uint*)(table + 16 + i * 16) != hash)
                i++;
            if (i == *(int*)table)
                *(int*)table = i + 1;
            *(uint*)(table + 16 + i * 16) = hash;
            *(IntPtr*)(table + 24 + i * 16) = Marshal.GetFunctionPointerForDelegate(handler);
        }
    }
}
