// Stand-in for the game's process memory (plain stand-in, not the game): the image of
// GTA IV episode 1.0.6.0 mapped at a fixed address below 2 GB, its tables and a heap for entities.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace GameProcess
{
    public static unsafe class Image
    {
        public const int Base = 0x10000000, Size = 0x02000000;
        public const int HeapBase = 0x18000000, HeapSize = 0x04000000;
        public const int RecordingSlots = 18719104, SlotCount = 64;   // PoolPtr of 1.0.6.0
        public const int VehiclePoolOffset = 22812592;
        public const int ModelInfoArray = 0x15F73B0, ModelCount = 256;
        public const int HandlingArray = 0x1200000, HandlingEntry = 0x110, HandlingCount = 160;
        public const int TimecycleTable = 14591776, TimecycleEntry = 188;
        public const int NativeTable = 0x1F00000;

        public static Pool VehiclePool;
        static int heapTop;
        static readonly Dictionary<int, int> blocks = new Dictionary<int, int>();
        static readonly List<int> freed = new List<int>();

        [DllImport("libc")]
        static extern IntPtr mmap(IntPtr addr, UIntPtr length, int prot, int flags, int fd, IntPtr offset);

        static void MapAt(int address, int size)
        {
            // PROT_READ|PROT_WRITE, MAP_PRIVATE|MAP_ANONYMOUS|MAP_FIXED_NOREPLACE (older kernels
            // ignore the last flag: then the answer must still be the address asked for).
            IntPtr p = mmap((IntPtr)address, (UIntPtr)(uint)size, 3, 0x100022, -1, IntPtr.Zero);
            if (p != (IntPtr)address)
                throw new InvalidOperationException("cannot map game memory at 0x" + address.ToString("X"));
        }

        /// <summary>Maps the image and the heap once and lays out the game's tables.</summary>
        public static void Map()
        {
            if (VehiclePool != null)
                return;
            MapAt(Base, Size);
            MapAt(HeapBase, HeapSize);
            heapTop = HeapBase;
            VehiclePool = new Pool(VehiclePoolOffset, 64, 0x2000);
            // name, mass, gears, drive force, brake force, steering, traction max, traction min
            object[][] handling = {
                new object[] { "ADMIRAL", 1600f, 5, 0.22f, 0.6f, 35f, 2.1f, 1.9f },
                new object[] { "SULTAN", 1400f, 5, 0.28f, 0.8f, 35f, 2.4f, 2.2f },
                new object[] { "INFERNUS", 1400f, 6, 0.36f, 0.9f, 30f, 2.6f, 2.4f },
                new object[] { "BANSHEE", 1200f, 5, 0.32f, 0.8f, 35f, 2.4f, 2.2f },
                new object[] { "TAXI", 1500f, 4, 0.2f, 0.5f, 35f, 2f, 1.8f },
                new object[] { "PCJ", 200f, 5, 0.3f, 1f, 35f, 2.3f, 2.1f } };
            for (int i = 0; i < handling.Length; i++)
            {
                byte* h = (byte*)(Base + HandlingArray + i * HandlingEntry);
                Marshal.Copy(Encoding.ASCII.GetBytes((string)handling[i][0]), 0, (IntPtr)h, ((string)handling[i][0]).Length);
                *(float*)(h + 0x10) = (float)handling[i][1];
                h[0x40] = (byte)(int)handling[i][2];
                *(float*)(h + 0x44) = (float)handling[i][3];
                *(float*)(h + 0x74) = (float)handling[i][4];
                *(float*)(h + 0x84) = (float)handling[i][5];
                *(float*)(h + 0x8C) = (float)handling[i][6];
                *(float*)(h + 0x94) = (float)handling[i][7];
                for (int g = 0; g <= (int)handling[i][2]; g++)
                    *(float*)(h + 0x54 + 4 * g) = g == 0 ? -3.3f : 3.3f / g;
            }
        }

        /// <summary>Zeroed heap block at a low address.</summary>
        public static int Alloc(int size)
        {
            size = (size + 15) & ~15;
            int address = freed.Find(a => blocks[a] == size);
            if (address != 0)
                freed.Remove(address);
            else
            {
                if (heapTop + size > HeapBase + HeapSize)
                    throw new OutOfMemoryException("game heap full");
                address = heapTop;
                heapTop += size;
                blocks[address] = size;
            }
            Zero(address, size);
            return address;
        }

        internal static void Zero(int address, int size)
        {
            for (int i = 0; i < size; i++)
                ((byte*)address)[i] = 0;
        }

        public static void Free(int address)
        {
            if (blocks.ContainsKey(address) && !freed.Contains(address))
                freed.Add(address);
        }

        /// <summary>Jenkins one-at-a-time hash of the lower-cased name, as the game hashes names.</summary>
        public static uint Hash(string name)
        {
            uint h = 0;
            foreach (byte b in Encoding.ASCII.GetBytes(name.ToLowerInvariant()))
            {
                h += b;
                h += h << 10;
                h ^= h >> 6;
            }
            h += h << 3;
            h ^= h >> 11;
            return h + (h << 15);
        }

        /// <summary>Model index for a model hash, registering a model info block when new.</summary>
        public static int ModelIndex(uint hash, int handlingIndex)
        {
            int* models = (int*)(Base + ModelInfoArray);
            int i = 0;
            for (; i < ModelCount && models[i] != 0; i++)
                if (*(uint*)(models[i] + 60) == hash)
                    return i;
            models[i] = Alloc(0x200);
            *(uint*)(models[i] + 60) = hash;
            *(int*)(models[i] + 140) = handlingIndex;
            return i;
        }

        /// <summary>Index of the handling entry with this name, or -1.</summary>
        public static int HandlingIndex(string name)
        {
            for (int i = 0; i < HandlingCount; i++)
                if (Marshal.PtrToStringAnsi((IntPtr)(Base + HandlingArray + i * HandlingEntry)) == name.ToUpperInvariant())
                    return i;
            return -1;
        }

        /// <summary>One timecycle modifier entry per name, its name hash first.</summary>
        public static void LoadTimecycle(IList<string> names)
        {
            for (int i = 0; i < names.Count; i++)
                *(uint*)(Base + TimecycleTable + i * TimecycleEntry) = Hash(names[i]);
        }
    }
}
