namespace MemBiter
{
    public class Functions
    {
        /// <summary>
        /// Fixed table of 50 four-byte slots (200 bytes), one per pointer ID; slot 0 value means
        /// free.
        /// </summary>
        public static unsafe int* usedAddresses = (int*) MemBiter.NativeLayer.Allocate(200U);

        public static unsafe sbyte* recordingBuffer;

        public static int VehiclePoolOffset = 22812592;

        public static uint getBase()
        {
            return MemBiter.NativeLayer.GetImageBase();
        }
        /// <summary>
        /// Returns the slot address, not its contents: ID 3 gives base + 12. No bounds check
        /// against the 50 slots.
        /// </summary>
        public unsafe static int getPointerFromList(int ID)
        {
            return (ID * 4) + (int)usedAddresses;
        }

        public unsafe static int[] getAllPointersFromList()
        {
            int counter;
            int[] pointers = new int[50];
            // Fifty slot addresses, each 4 bytes past the previous one.
            for (counter = 0; counter < 50; counter++)
            {
                pointers[counter] = (counter*4)+(int)usedAddresses;
            }
            return pointers;
        }

        public unsafe static int getAddressOfList()
        {
            return (int)usedAddresses;
        }

        /// <summary>
        /// Reads the stored pointer in slot ID; zero means nothing is held there.
        /// </summary>
        public unsafe static int checkNull(int ID)
        {
            return *(int*)((ID * 4) + (int)usedAddresses);
        }

        public unsafe static sbyte releaseRRRPointer(int ID)
        {
            // Returns 1 only when a held pointer was freed; the slot is zeroed so a second call
            // returns 0 instead of freeing twice.
            if (usedAddresses == null)
                return 0;

            if (*(int*)((int)usedAddresses + (ID * 4)) != 0)
            {
                MemBiter.NativeLayer.Free(*(int*)((int)usedAddresses + (ID * 4)));
                *(int*)((int)usedAddresses + (ID * 4)) = 0;
                return 1;
            }
            return 0;
        }

        public unsafe static int getPtrEmptyRecordingInByte(int sizeArr)
        {
            // Only one recording buffer exists at a time; any earlier one is freed, so pointers
            // returned by earlier calls become invalid.
            if (recordingBuffer != null)
                MemBiter.NativeLayer.Free(recordingBuffer);
            recordingBuffer = (sbyte*)MemBiter.NativeLayer.Allocate((uint)sizeArr);
            int counter;
            int counter2 = 0;
            // Buffer is zero-filled except that every 32nd byte after the first is 1: indices 32,
            // 64, 96 get 1 while index 0 stays 0, because counter2 starts at 0.
            for (counter = 0; counter < sizeArr; counter++)
            {
                *(sbyte*)((int)recordingBuffer + counter) = 0;
                if (counter2 == 32)
                {
                    *(sbyte*)((int)recordingBuffer + counter) = 1;
                    counter2 = 0;
                }
                counter2 = counter2 + 1;
            }
            return (int)recordingBuffer;
        }

        public unsafe static int getBase2()
        {
            return MemBiter.NativeLayer.GetModuleHandleW(0);
        }

        public unsafe static void setPTFXTint(int ptfx, int r, int g, int b, int a)
        {
            MemBiter.NativeLayer.CallNative(3489415208U, ptfx, r, g, b, a);
        }


        /// <summary>
        /// PoolAddress is an offset added to the module base, not an absolute address.
        /// </summary>
        public static int[] GetListOfHandlesInPool(int PoolAddress)
        {
            return MemBiter.NativeLayer.GetPoolHandles((int)MemBiter.NativeLayer.GetImageBase() + PoolAddress);
        }

        public static int[] GetBlipHandleList(int PoolAddress)
        {
            return MemBiter.NativeLayer.GetPoolHandles((int)MemBiter.NativeLayer.GetImageBase() + PoolAddress);
        }

        /// <summary>
        /// The unsigned offset is added to the base before the cast, so the sum wraps as uint
        /// rather than int.
        /// </summary>
        public static int[] GetWeaponHandleList(uint PoolAddress)
        {
            return MemBiter.NativeLayer.GetPoolHandles((int)(MemBiter.NativeLayer.GetImageBase() + PoolAddress));
        }

        public static int getBaseAddress()
        {
            return (int)MemBiter.NativeLayer.GetImageBase();
        }


        /// <summary>
        /// Each wrapper passes a fixed hash identifying the game function; the CallNative overload
        /// chosen matches the argument shape.
        /// </summary>
        public unsafe static void attachPedToVehicle(int Ped, int Vehicle, int bone, int flagA, float x, float y, float z, float extra, int extra1, int extra2)
        {
            MemBiter.NativeLayer.CallNative(1595939267U, Ped, Vehicle, bone, flagA, x, y, z, extra, extra1, extra2);
        }

        public unsafe static void SetRecToPointNearCoord(int vehicle, float x, float y, float z)
        {
            MemBiter.NativeLayer.CallNative(2071143520U, vehicle, x, y, z);
        }

        public unsafe static void SetFOVChannelScript(int bl)
        {
            MemBiter.NativeLayer.CallNative(1431955472U, bl);
        }

        public unsafe static void SetCarFOVMax(float fmax)
        {
            MemBiter.NativeLayer.CallNative(1772434737U, fmax);
        }

        public unsafe static void SetCarFOVMin(float fmin)
        {
            MemBiter.NativeLayer.CallNative(678903955U, fmin);
        }

        public unsafe static void SetCarFOVStartSpeed(float fStartSpeed)
        {
            MemBiter.NativeLayer.CallNative(118142940U, fStartSpeed);
        }

        public unsafe static void SetCarFOVRate(float fRate)
        {
            MemBiter.NativeLayer.CallNative(1397740750U, fRate);
        }

        public unsafe static void ApplyForceToObject(int objHandle, int param1, float x, float y, float z, float rx, float ry, float rz, int param2, int param3, int param4, int param5)
        {
            MemBiter.NativeLayer.CallNative(3036455417U, objHandle, param1, x, y, z, rx, ry, rz, param2, param3, param4, param5);
        }

        public unsafe static void setVisibility(float x, float y, float z, float radius, int model, int state)
        {
            MemBiter.NativeLayer.CallNative(1882173163U, x, y, z, radius, model, state);
        }
        /// <summary>
        /// Same argument shape as setVisibility; only the function hash differs.
        /// </summary>
        public unsafe static void setCollision(float x, float y, float z, float radius, int model, int state)
        {
            MemBiter.NativeLayer.CallNative(2281975239U, x, y, z, radius, model, state);
        }

        public unsafe static int GetInt(int offset, int address)
        {
            return *(int*)(address + offset);
        }

        public static int GetInt(int offset, uint address)
        {
            return GetInt(offset, (int)address);
        }

        public unsafe static void SetInt(int offset, int address, int value)
        {
            *(int*)(address + offset) = value;
        }

        public static void SetInt(int offset, uint address, int value)
        {
            SetInt(offset, (int)address, value);
        }

        public unsafe static float GetFloat(int offset, int address)
        {
            return *(float*)(address + offset);
        }

        public static float GetFloat(int offset, uint address)
        {
            return GetFloat(offset, (int)address);
        }

        public unsafe static void SetFloat(int offset, int address, float value)
        {
            *(float*)(address + offset) = value;
        }

        public static void SetFloat(int offset, uint address, float value)
        {
            SetFloat(offset, (int)address, value);
        }

        public unsafe static byte GetByte(int offset, int address)
        {
            return *(byte*)(address + offset);
        }

        public static byte GetByte(int offset, uint address)
        {
            return GetByte(offset, (int)address);
        }

        public unsafe static void SetByte(int offset, int address, int value)
        {
            *(byte*)(address + offset) = (byte)value;
        }

        public static void SetByte(int offset, uint address, byte value)
        {
            SetByte(offset, (int)address, value);
        }

        public unsafe static sbyte GetSChar(int offset, int address)
        {
            return *(sbyte*)(address + offset);
        }

        public static sbyte GetSChar(int offset, uint address)
        {
            return GetSChar(offset, (int)address);
        }

        public unsafe static void SetSChar(int offset, int address, sbyte value)
        {
            *(sbyte*)(address + offset) = value;
        }

        public static void SetSChar(int offset, uint address, sbyte value)
        {
            SetSChar(offset, (int)address, value);
        }

        public unsafe static ushort GetUInt16(int offset, int address)
        {
            return *(ushort*)(address + offset);
        }

        public static ushort GetUInt16(int offset, uint address)
        {
            return GetUInt16(offset, (int)address);
        }

        public unsafe static void SetUInt16(int offset, int address, ushort value)
        {
            *(ushort*)(address + offset) = value;
        }

        public static void SetUInt16(int offset, uint address, ushort value)
        {
            SetUInt16(offset, (int)address, value);
        }

        public unsafe static uint GetUnsignedInt(int offset, int address)
        {
            return *(uint*)(address + offset);
        }

        public static uint GetUnsignedInt(int offset, uint address)
        {
            return GetUnsignedInt(offset, (int)address);
        }

        public unsafe static void SetUnsignedInt(int offset, int address, uint value)
        {
            *(uint*)(address + offset) = value;
        }

        public static void SetUnsignedInt(int offset, uint address, uint value)
        {
            SetUnsignedInt(offset, (int)address, value);
        }

        public unsafe static void SetBytes(int offset, int address, sbyte[] bytes, int count)
        {
            for (int counter = 0; counter < count; counter++)
                *(sbyte*)(address + offset + counter) = bytes[counter];
        }

        /// <summary>
        /// PoolOffset is added to the module base; the pool struct starts with the objects
        /// pointer and holds the entry size at +12. The handle's index sits above its low byte.
        /// </summary>
        public unsafe static int GetAddressOfItemInPool(int PoolOffset, int handle)
        {
            int pool = *(int*)((int)MemBiter.NativeLayer.GetImageBase() + PoolOffset);
            return *(int*)pool + (handle >> 8) * *(int*)(pool + 12);
        }

        /// <summary>
        /// Address of entry index of the handling array (0x110 bytes each).
        /// </summary>
        public static int getAddressOfArray(int index)
        {
            return (int)MemBiter.NativeLayer.GetImageBase() + 0x1200000 + index * 0x110;
        }

        /// <summary>
        /// Copies the frames into a new block, 32 bytes each in field order, and returns its
        /// address. The block is not kept in the pointer table.
        /// </summary>
        public unsafe static int getAddressofRecording(VehicleRecordingEx[] recording)
        {
            VehicleRecordingEx* frames = (VehicleRecordingEx*)MemBiter.NativeLayer.Allocate((uint)(recording.Length * 32));
            for (int counter = 0; counter < recording.Length; counter++)
                frames[counter] = recording[counter];
            return (int)frames;
        }

        /// <summary>
        /// Empty (zeroed) buffer of count 32-byte frames, kept in pointer table slot ID; whatever
        /// the slot held before is freed.
        /// </summary>
        public unsafe static int getPtrEmptyRecording(int ID, int count)
        {
            releaseRRRPointer(ID);
            *(int*)((int)usedAddresses + (ID * 4)) = (int)MemBiter.NativeLayer.Allocate((uint)(count * 32));
            return checkNull(ID);
        }

        /// <summary>
        /// The model info array at base + arrayOffset holds one pointer per model index.
        /// </summary>
        public unsafe static int getModelInfoInt(int modelIndex, int arrayOffset, int offset)
        {
            return GetInt(offset, *(int*)((int)MemBiter.NativeLayer.GetImageBase() + arrayOffset + modelIndex * 4));
        }

        public unsafe static float getModelInfoFloat(int modelIndex, int arrayOffset, int offset)
        {
            return GetFloat(offset, *(int*)((int)MemBiter.NativeLayer.GetImageBase() + arrayOffset + modelIndex * 4));
        }

        public unsafe static void setModelInfoInt(int modelIndex, int arrayOffset, int offset, int value)
        {
            SetInt(offset, *(int*)((int)MemBiter.NativeLayer.GetImageBase() + arrayOffset + modelIndex * 4), value);
        }

        public unsafe static void setModelInfoFloat(int modelIndex, int arrayOffset, int offset, float value)
        {
            SetFloat(offset, *(int*)((int)MemBiter.NativeLayer.GetImageBase() + arrayOffset + modelIndex * 4), value);
        }

        public unsafe static void setModelInfoByte(int modelIndex, int arrayOffset, int offset, int value)
        {
            SetByte(offset, *(int*)((int)MemBiter.NativeLayer.GetImageBase() + arrayOffset + modelIndex * 4), value);
        }
    }
}
