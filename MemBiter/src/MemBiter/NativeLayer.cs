using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace MemBiter
{
    /// <summary>
    /// Native layer: memory below 2 GB (so the int pointer casts of Functions hold), the game
    /// image's base, natives called by hash through the game's native table, and pool handles.
    /// </summary>
    public unsafe static class NativeLayer
    {
        const uint ImageBase = 0x10000000;
        const uint NativeTable = 0x1F00000;

        [DllImport("libc")]
        static extern IntPtr mmap(IntPtr addr, UIntPtr length, int prot, int flags, int fd, IntPtr offset);

        [DllImport("libc")]
        static extern int munmap(IntPtr addr, UIntPtr length);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        delegate void NativeHandler(IntPtr context);

        static long nextAddress = 0x40000000;

        /// <summary>
        /// Zeroed block below 2 GB. A 16-byte header in front of it keeps the mapped length for Free.
        /// </summary>
        public static void* Allocate(uint size)
        {
            long length = (size + 16L + 0xFFF) & ~0xFFFL;
            // A freed block of the same length is used again, zeroed, before new memory is mapped.
            if (freed.TryGetValue(length, out Stack<long> same) && same.Count > 0)
            {
                byte* b = (byte*)same.Pop();
                for (long i = 16; i < length; i++)
                    b[i] = 0;
                return b + 16;
            }
            for (int tries = 0; tries < 0x4000; tries++)
            {
                if (nextAddress + length > 0x80000000L)
                    nextAddress = 0x40000000;
                // PROT_READ|PROT_WRITE, MAP_PRIVATE|MAP_ANONYMOUS|MAP_FIXED_NOREPLACE; a kernel that
                // ignores the last flag may answer another address, which is given back.
                IntPtr p = mmap((IntPtr)nextAddress, (UIntPtr)(ulong)length, 3, 0x100022, -1, IntPtr.Zero);
                if (p == (IntPtr)nextAddress)
                {
                    nextAddress += length;
                    *(long*)p = length;
                    return (byte*)p + 16;
                }
                if (p != (IntPtr)(-1))
                    munmap(p, (UIntPtr)(ulong)length);
                nextAddress += 0x10000;
            }
            return null;
        }

        public static void Free(void* p)
        {
            if (p == null)
                return;
            // Like a heap's free, the memory stays mapped: a pointer the game still holds reads
            // stale data instead of faulting.
            byte* block = (byte*)p - 16;
            long length = *(long*)block;
            if (!freed.ContainsKey(length))
                freed[length] = new Stack<long>();
            freed[length].Push((long)block);
        }

        static readonly Dictionary<long, Stack<long>> freed = new Dictionary<long, Stack<long>>();

        public static void Free(int p)
        {
            Free((void*)p);
        }

        public static uint GetImageBase()
        {
            return ImageBase;
        }

        public static int GetModuleHandleW(int lpModuleName)
        {
            return (int)ImageBase;
        }

        /// <summary>
        /// Table: int count at +0, entries of 16 bytes from +16 {uint hash; int pad; long function}.
        /// The context handed over: int argc, int result, then the arguments 4 bytes each.
        /// </summary>
        static void Call(uint hash, params int[] args)
        {
            byte* table = (byte*)(ImageBase + NativeTable);
            for (int i = 0; i < *(int*)table; i++)
            {
                byte* entry = table + 16 + i * 16;
                if (*(uint*)entry != hash)
                    continue;
                int[] context = new int[args.Length + 2];
                context[0] = args.Length;
                args.CopyTo(context, 2);
                // Mono answers the registering delegate itself (of the game's own type), so the
                // call goes through DynamicInvoke rather than a cast.
                fixed (int* c = context)
                    Marshal.GetDelegateForFunctionPointer(*(IntPtr*)(entry + 8), typeof(NativeHandler)).DynamicInvoke((IntPtr)c);
                return;
            }
        }

        static int F(float f)
        {
            return *(int*)&f;
        }

        public static void CallNative(uint hash, int a, int b, int c, int d, int e)
        {
            Call(hash, a, b, c, d, e);
        }

        public static void CallNative(uint hash, int a, int b, int c, int d, float x, float y, float z, float e, int f, int g)
        {
            Call(hash, a, b, c, d, F(x), F(y), F(z), F(e), f, g);
        }

        public static void CallNative(uint hash, int a, int b, float x, float y, float z, float rx, float ry, float rz, int c, int d, int e, int f)
        {
            Call(hash, a, b, F(x), F(y), F(z), F(rx), F(ry), F(rz), c, d, e, f);
        }

        public static void CallNative(uint hash, int a, float x, float y, float z)
        {
            Call(hash, a, F(x), F(y), F(z));
        }

        public static void CallNative(uint hash, int a)
        {
            Call(hash, a);
        }

        public static void CallNative(uint hash, float x)
        {
            Call(hash, F(x));
        }

        public static void CallNative(uint hash, float x, float y, float z, float r, int a, int b)
        {
            Call(hash, F(x), F(y), F(z), F(r), a, b);
        }

        /// <summary>
        /// The pool struct {objects, flags, count, entrySize}: a flag byte with 0x80 set marks a
        /// free slot; a used slot's handle is (index &lt;&lt; 8) | flag.
        /// </summary>
        public static int[] GetPoolHandles(int addressOfPoolPointer)
        {
            int pool = *(int*)addressOfPoolPointer;
            byte* flags = (byte*)*(int*)(pool + 4);
            List<int> handles = new List<int>();
            for (int i = 0; i < *(int*)(pool + 8); i++)
                if ((flags[i] & 0x80) == 0)
                    handles.Add((i << 8) | flags[i]);
            return handles.ToArray();
        }
    }
}
