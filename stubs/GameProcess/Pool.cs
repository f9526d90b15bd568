// Stand-in for the game's process memory (plain stand-in, not the game): a pool of entities laid
// out as the game keeps it, {objects, flags, count, entrySize}, its pointer at base + offset.
namespace GameProcess
{
    public unsafe class Pool
    {
        public readonly int Struct;

        public Pool(int offset, int count, int entrySize)
        {
            Struct = Image.Alloc(16);
            int* p = (int*)Struct;
            p[0] = Image.Alloc(count * entrySize);
            p[1] = Image.Alloc(count);
            p[2] = count;
            p[3] = entrySize;
            for (int i = 0; i < count; i++)
                ((byte*)p[1])[i] = 0x80;
            *(int*)(Image.Base + offset) = Struct;
        }

        byte* Flags { get { return (byte*)((int*)Struct)[1]; } }

        /// <summary>Takes the first free slot (zeroed) and answers its handle, (index &lt;&lt; 8) | reuse counter.</summary>
        public int Add()
        {
            int* p = (int*)Struct;
            for (int i = 0; i < p[2]; i++)
                if ((Flags[i] & 0x80) != 0)
                {
                    Flags[i] = (byte)(((Flags[i] & 0x7F) + 1) & 0x7F);
                    Image.Zero(Address(i << 8), p[3]);
                    return (i << 8) | Flags[i];
                }
            throw new System.InvalidOperationException("pool full");
        }

        public void Remove(int handle)
        {
            Flags[handle >> 8] |= 0x80;
        }

        public int Address(int handle)
        {
            int* p = (int*)Struct;
            return p[0] + (handle >> 8) * p[3];
        }
    }
}
