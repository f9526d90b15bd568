/*
 * Xunit tests drive the MemBiter Functions helpers against memory that the GameProcess stubs lay
 * out at fixed low addresses, then read back what each helper wrote or found, from typed reads and
 * writes through recording buffers and pools to model, handling and native-table lookups. Because
 * the image, the vehicle pool and the native table are static and mapped once, the assembly
 * attribute turns off parallel test runs so tests cannot change them under each other.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using GameProcess;
using MemBiter;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

public unsafe class FunctionsTests
{
    [Fact]
    public void ReadsAndWritesEachWidth()
    {
        // NativeLayer.Allocate maps below 2 GB, so the pointer fits a positive int, which InRange
        // checks before it is used as the base for every call below.
        int a = (int)NativeLayer.Allocate(64);
        Assert.InRange(a, 1, int.MaxValue);
        Functions.SetInt(0, a, -5);
        Functions.SetFloat(4, (uint)a, 1.5f);
        Functions.SetByte(8, a, 200);
        Functions.SetSChar(9, (uint)a, -100);
        Functions.SetUInt16(10, a, 60000);
        Functions.SetUnsignedInt(12, (uint)a, 4000000000U);
        // Only the first 2 of the 3 bytes are written, so the int read at 16 sees 1, 2 and then
        // two bytes left zero by Allocate, which little-endian order reads as 0x0201.
        Functions.SetBytes(16, a, new sbyte[] { 1, 2, 3 }, 2);
        Assert.Equal(-5, Functions.GetInt(0, (uint)a));
        Assert.Equal(1.5f, Functions.GetFloat(4, a));
        Assert.Equal(200, Functions.GetByte(8, (uint)a));
        Assert.Equal(-100, Functions.GetSChar(9, a));
        Assert.Equal(60000, Functions.GetUInt16(10, (uint)a));
        Assert.Equal(4000000000U, Functions.GetUnsignedInt(12, a));
        Assert.Equal(0x0201, Functions.GetInt(16, a));
        NativeLayer.Free(a);
    }

    [Fact]
    public void PointerTableAllocatesChecksAndReleases()
    {
        // The read at 9 * 32 + 28 is the last float of the tenth 32-byte frame, so asking for 10
        // must give at least ten zeroed frames.
        int p = Functions.getPtrEmptyRecording(3, 10);
        Assert.NotEqual(0, p);
        Assert.Equal(p, Functions.checkNull(3));
        Assert.Equal(0, Functions.GetInt(9 * 32 + 28, p));
        // Release answers 1 while slot 3 holds a pointer and 0 once it is empty, and after it
        // checkNull gives 0 for that slot.
        Assert.Equal(1, Functions.releaseRRRPointer(3));
        Assert.Equal(0, Functions.checkNull(3));
        Assert.Equal(0, Functions.releaseRRRPointer(3));
    }

    [Fact]
    public void RecordingBufferHoldsFramesOf32Bytes()
    {
        var frames = new VehicleRecordingEx[3];
        for (int i = 0; i < 3; i++)
            frames[i] = new VehicleRecordingEx { time = 100 * i, velx = (ushort)(i + 1), rightx = (sbyte)-i, steer = 7, handbreak = 1, posx = i, posz = 0.5f * i };
        int p = Functions.getAddressofRecording(frames);
        for (int i = 0; i < 3; i++)
        {
            // Frame i starts at 32 * i; the offsets read here place time at 0, velx at 4, rightx
            // at 10, steer at 16, handbreak at 19, posx at 20 and posz at 28.
            Assert.Equal(100 * i, Functions.GetInt(32 * i, p));
            Assert.Equal(i + 1, Functions.GetUInt16(32 * i + 4, p));
            Assert.Equal(-i, Functions.GetSChar(32 * i + 10, p));
            Assert.Equal(7, Functions.GetSChar(32 * i + 16, p));
            Assert.Equal(1, Functions.GetByte(32 * i + 19, p));
            Assert.Equal(i, Functions.GetFloat(32 * i + 20, p));
            Assert.Equal(0.5f * i, Functions.GetFloat(32 * i + 28, p));
        }
    }

    [Fact]
    public void PoolItemsAndHandleListMatchTheImage()
    {
        Image.Map();
        int h = Image.VehiclePool.Add();
        // A handle's upper bits are its slot index, so both sides must give the objects array plus
        // (h >> 8) times the 0x2000 entry size.
        Assert.Equal(Image.VehiclePool.Address(h), Functions.GetAddressOfItemInPool(Functions.VehiclePoolOffset, h));
        Assert.Contains(h, Functions.GetListOfHandlesInPool(Functions.VehiclePoolOffset));
        Image.VehiclePool.Remove(h);
        // Remove sets the slot's 0x80 flag, which marks it free, so the handle list skips it.
        Assert.DoesNotContain(h, Functions.GetListOfHandlesInPool(Functions.VehiclePoolOffset));
    }

    [Fact]
    public void ModelInfoAndHandlingEntries()
    {
        Image.Map();
        int handling = Image.HandlingIndex("sultan");
        int model = Image.ModelIndex(Image.Hash("SULTAN"), handling);
        // Offset 140 of a model info block holds the handling index that ModelIndex stored when it
        // registered the model.
        Assert.Equal(handling, Functions.getModelInfoInt(model, Image.ModelInfoArray, 140));
        Assert.Equal("SULTAN", Marshal.PtrToStringAnsi((IntPtr)Functions.getAddressOfArray(handling)));
        Functions.setModelInfoInt(model, Image.ModelInfoArray, 140, 2);
        Functions.setModelInfoFloat(model, Image.ModelInfoArray, 56, 1.25f);
        Assert.Equal(2, Functions.getModelInfoInt(model, Image.ModelInfoArray, 140));
        Assert.Equal(1.25f, Functions.getModelInfoFloat(model, Image.ModelInfoArray, 56));
        // Puts the original handling index back so later tests find the model as Map and
        // ModelIndex left it.
        Functions.setModelInfoInt(model, Image.ModelInfoArray, 140, handling);
    }

    [Fact]
    public void NativeByHashReachesTheNativeTable()
    {
        var calls = new List<int[]>();
        NativeHandler h = c =>
        {
            // The context holds argc at +0 and the arguments from +8, 4 bytes each.
            var args = new int[Marshal.ReadInt32(c)];
            Marshal.Copy(c + 8, args, 0, args.Length);
            calls.Add(args);
        };
        Natives.Register(1772434737U, h);
        Natives.Register(2071143520U, h);
        Functions.SetCarFOVMax(55f);
        Functions.SetRecToPointNearCoord(7, 1f, 2f, 3f);
        Functions.SetCarFOVMin(10f);
        // Two calls mean SetCarFOVMin reaches neither registered hash; the first and second
        // entries come from SetCarFOVMax and SetRecToPointNearCoord in that order.
        Assert.Equal(2, calls.Count);
        // Floats travel as their bit patterns, so the int is turned back into a float before
        // comparing.
        Assert.Equal(55f, BitConverter.ToSingle(BitConverter.GetBytes(calls[0][0]), 0));
        Assert.Equal(new[] { 7, BitConverter.ToInt32(BitConverter.GetBytes(1f), 0), BitConverter.ToInt32(BitConverter.GetBytes(2f), 0), BitConverter.ToInt32(BitConverter.GetBytes(3f), 0) }, calls[1]);
    }
}
