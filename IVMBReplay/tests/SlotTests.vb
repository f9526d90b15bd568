Imports System.Reflection
Imports System.Runtime.InteropServices
Imports GTA

''' <summary>
''' Recordings in slots: load, choose, play in the player's car, teleport and the memory tools.
''' </summary>
Public Class SlotTests
    ''' <summary>A cell of the game's recording slot table: +4 frames, +8 size, +0xC status.</summary>
    Shared Function Cell(slot As Integer, off As Integer) As Integer
        ' Each slot takes 16 bytes, so slot 1's status is read at RecordingSlots + 16 + 12. The +4
        ' cell is used elsewhere as the address of the slot's frame buffer.
        Return Marshal.ReadInt32(New IntPtr(GameProcess.Image.Base + GameProcess.Image.RecordingSlots + slot * 16 + off))
    End Function

    Shared Function Car() As Vehicle
        Return Game.LocalPlayer.Character.CurrentVehicle
    End Function

    ''' <summary>Fresh host with carrec001 in slot 1 (no Z offset) and the menu closed on its main group.</summary>
    Shared Function Loaded() As GameHost.Host
        Dim host = TestHost.Start()
        ' The menu's shared state is reset in place, and WEB_CAM is cleared. "f 0" then sets the
        ' speed that U uses later.
        ModType("GTAMenu").GetField("DISPLAY_OPTIONS").SetValue(Nothing, False)
        ModType("GTAMenu").GetField("MENU_GROUP_ID").SetValue(Nothing, 0)
        ModType("GTAMenu").GetMethod("clearMenu").Invoke(Nothing, Nothing)
        ModType("RRR_Common").GetField("WEB_CAM").SetValue(Nothing, Nothing)
        For Each l In {"wait 2", "f 0", "slot 1", "load 1 1"}
            host.Line(l)
        Next
        Return host
    End Function

    ''' <summary>A click on each row given in the open menu (the wheel steps down to it first).</summary>
    Shared Sub Menu(host As GameHost.Host, ParamArray rows() As Integer)
        ' Wheel steps count from the current selection, not from the top. Menu(host, 0, 4) clicks
        ' the selected row, then moves four rows down in the group that opened and clicks there.
        For Each r In rows
            For i = 1 To r
                host.Line("wheel 1")
            Next
            For Each l In {"mouse left down", "wait 1", "mouse left up", "wait 1"}
                host.Line(l)
            Next
        Next
    End Sub

    <Fact>
    Public Sub LoadPutsTheFileIntoTheSlotAndRefusesMistakes()
        Dim host = Loaded()
        Dim file = IO.File.ReadAllBytes(Game.InstallFolder & "/scripts/mbreplay/recordings/carrec001.rrr")
        ' 11488 bytes is 359 frames of 32. The file holds one byte past its frames, so only its
        ' first 11488 bytes are compared with the slot buffer.
        Dim mem(11487) As Byte
        Marshal.Copy(New IntPtr(Cell(1, 4)), mem, 0, mem.Length)
        Assert.Equal(file.Take(11488), mem)
        Assert.Equal({11488, 1}, {Cell(1, 8), Cell(1, 12)})
        Assert.Contains("Track has length of : 1.0739", host.Output)
        Assert.Contains("Track has 17 slow curves.", host.Output)
        Dim ptr = Cell(1, 4)
        IO.File.Copy(Game.InstallFolder & "/scripts/mbreplay/recordings/carrec001.rrr", Game.InstallFolder & "/scripts/mbreplay/recordings/carrec002.rrr")
        ' Each line tests a refusal. A second load into occupied slot 1 is refused, as is a
        ' missing file. Slot 50 accepts carrec001. The final "load 1 1" comes while key 3 is
        ' playing slot 1 (status 2).
        For Each l In {"load 2 1", "load 7 3", "load x 3", "load 1 50", "key 3", "load 1 1", "key F1"}
            host.Line(l)
        Next
        Menu(host, 0)
        Assert.Contains("Import ( 001 )", host.Screen())
        Assert.Contains("Clear slot before loading another file.", host.Output)
        Assert.Contains("File does not exists at", host.Output)
        Assert.Contains("Wait until playback is finished. Code: 1 : 2", host.Output)
        Assert.Equal({ptr, 0, 0, 1}, {Cell(1, 4), Cell(3, 4), Cell(3, 12), Cell(50, 12)})
        ' "slow curves." appears twice: once for the first load and once for slot 50.
        Assert.Equal(2, Split(host.Output, "slow curves.").Length - 1)
    End Sub

    <Fact>
    Public Sub ImportFromTheFilesMenuLoadsTheClickedFile()
        Dim host = Loaded()
        ' File id 1 and three clicks on the first row of each group that opens import carrec001
        ' back into the cleared slot 1.
        host.Line("key 4") ' clears slot 1
        host.Line("file 1")
        host.Line("key F1")
        Menu(host, 0, 0, 0)
        Assert.Equal({11488, 1}, {Cell(1, 8), Cell(1, 12)})
        Assert.Contains("# Slot 1 # ~g~OK", host.Screen())
        Assert.Contains("SUCCESSFULLY IMPORTED 001", host.Screen())
    End Sub

    <Fact>
    Public Sub SlotKeysMenuFileIdAndFilter()
        Dim host = Loaded()
        ' Subtract stops at slot 1 and Add stops at slot 50, however often they are pressed.
        For Each l In {"slot 2", "key Subtract", "key Subtract"}
            host.Line(l)
        Next
        Assert.Contains("Setting RRR slot to 1", host.Screen())
        For Each l In {"slot 49", "key Add", "key Add"}
            host.Line(l)
        Next
        Assert.Contains("Setting RRR slot to 50", host.Screen())
        ' In a car the digits also act on the slot: 9 starts it looped, hence "Playing" below.
        For Each l In {"slot 1", "key Multiply", "key 9", "key 2", "key Back", "key 6", "key Return"}
            host.Line(l)
        Next
        Assert.Contains("Updated filename to: 96", host.Output)
        ' Filter zz matches nothing, so the Files list opened later lacks carrec001.rrr until
        ' "file 1" puts it in the first row.
        host.Line("filter zz")
        host.Line("key F1")
        Menu(host, 0, 7)
        Assert.Contains("Slot 1 #~y~96 # ~g~Playing", host.Screen())
        Assert.Matches("Slot 2 #~y~\S* # ~w~null", host.Screen())
        Menu(host, 1)
        Assert.Contains("# Slot 2 # ~w~null", host.Screen())
        Menu(host, 0)
        Assert.DoesNotContain("carrec001.rrr", host.Screen())
        host.Line("file 1")
        host.Line("wait 1")
        Assert.Contains("text 0.055 0.25 carrec001.rrr", host.Screen())
        ' Scrolled down a list of ten, then narrowed to one file: the rows past it stay empty.
        For i = 2 To 10
            IO.File.Copy(Game.InstallFolder & "/scripts/mbreplay/recordings/carrec001.rrr", Game.InstallFolder & "/scripts/mbreplay/recordings/carrec0" & i.ToString("00") & ".rrr", True)
        Next
        host.Line("filter 0")
        For i = 1 To 10 : host.Line("wheel 1") : Next
        host.Line("filter 001")
        host.Line("wait 1")
        Assert.Contains("text 0.055 0.2 Files", host.Screen())
        ' The check is that no console error is reported after the narrowed list is shorter than
        ' the scroll position.
        Assert.DoesNotContain("Error in", host.Output)
    End Sub

    <Fact>
    Public Sub KeysPlayTheSlotInThePlayersCar()
        Dim host = Loaded()
        Dim v = Car()
        host.Line("key 3")
        host.Line("wait 30")
        Assert.Equal(2, Cell(1, 12))
        ' Slot 1 starts at X 50, Y 400, so 30 waits of playback move the car along X while Y stays
        ' at 400.
        Assert.InRange(v.Position.X, 60, 90)
        Assert.Equal(400, v.Position.Y, 2)
        Dim x = v.Position.X
        host.Line("key 2")
        ' Key 2 moves the car more than 15 units ahead at once, without a wait.
        Assert.True(v.Position.X > x + 15)
        host.Line("key 5")
        Assert.Contains("55361", host.Screen())
        ' U hands the car to AI at the speed set with f: 0 holds it where it is.
        host.Line("key U")
        x = v.Position.X
        host.Line("wait 10")
        ' With speed 0 the AI keeps the car still, while the slot stays in status 2.
        Assert.Equal({x, 2}, {v.Position.X, Cell(1, 12)})
        host.Line("key 1")
        Assert.Equal(1, Cell(1, 12))
        host.Line("key 9")
        Assert.Equal(2, Cell(1, 12))
        ' Key 1 stops playback, setting status 1, and key 9 starts it again from the start near X
        ' 50.
        Assert.InRange(v.Position.X, 50, 52)
        host.Line("key 4")
        Assert.Contains("RAM Rec cleared", host.Screen())
        host.Line("key 3")
        ' Once key 4 has cleared slot 1, key 3 has nothing to play and both cells stay 0.
        Assert.Equal({0, 0}, {Cell(1, 4), Cell(1, 12)})
        Dim niko = Game.LocalPlayer.Character
        host.Line("key 8")
        Assert.Contains("Driver added", host.Screen())
        ' Key 8 seats a driver other than the player, and Ctrl+J puts the player back on the
        ' driver's seat.
        Assert.True(v.GetPedOnSeat(VehicleSeat.Driver) IsNot Nothing AndAlso v.GetPedOnSeat(VehicleSeat.Driver) <> niko)
        host.Line("key LControlKey+J")
        Assert.True(v.GetPedOnSeat(VehicleSeat.Driver) = niko)
    End Sub

    <Fact>
    Public Sub TeleportMovesTheCarThePlayerOrTheCameraToTheStart()
        Dim host = Loaded()
        Dim v = Car()
        host.Line("key F1")
        ' The first row opens a group whose fifth row moves the car to frame 1's position and
        ' heading. Later clicks reuse that still-selected row, first on foot and then in the free
        ' camera.
        Menu(host, 0, 4)
        Assert.Contains("Repositioning car to record 1 : X:50 Y:400 Z:14.8", host.Output)
        Assert.Equal(-90, v.Heading, 1)
        Assert.Equal(400, v.Position.Y, 2)
        ' Leave is not public on Ped, so reflection is the way to get the player out of the car
        ' here.
        GetType(Ped).GetMethod("Leave", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Game.LocalPlayer.Character, Nothing)
        Menu(host, 0)
        Assert.Equal(New Vector3(50, 400, 14.8F), Game.LocalPlayer.Character.Position)
        host.Line("key F6")
        Menu(host, 0)
        Assert.Equal(New Vector3(50, 400, 14.8F), Game.CurrentCamera.Position)
        host.Line("key F6")
    End Sub

    <Fact>
    Public Sub MemoryToolsDumpRaiseFreeAndPrint()
        Dim host = Loaded()
        host.Line("dump")
        Dim lines = IO.File.ReadAllLines(Game.InstallFolder & "/dump.txt")
        ' The dump writes 17 lines per frame, 359 × 17 in all. Frame 0's lines at indexes 14 and
        ' 15 end in the start X 50 and Y 400.
        Assert.Equal(359 * 17, lines.Length)
        Assert.Equal({"0 : 50", "0 : 400", "32 : 120"}, {lines(14), lines(15), lines(17)})
        host.Line("f 1")
        host.Line("sset")
        ' Frame 0's Z float sits at byte 28, after X at 20 and Y at 24. With f 1, sset raises it
        ' from 14.8 to 15.8. The Int32 read is reinterpreted as a Single.
        Assert.Equal(15.8F, BitConverter.ToSingle(BitConverter.GetBytes(Marshal.ReadInt32(New IntPtr(Cell(1, 4) + 28))), 0))
        host.Line("inf hi")
        host.Line("wait 1")
        Assert.Contains("whatt ~hi~greeny meeay", host.Screen())
        host.Line("key Z")
        Assert.Contains(Hex(Car().MemoryAddress), host.Output)
        host.Line("fov 50 70 10 2")
        ' The flags live in a non-public shared dictionary of GTA.Sim, so they are read by
        ' reflection. Bare "fov" sets fov_channel_script back to 0.
        Dim flags As Dictionary(Of String, Object) = GetType(Game).Assembly.GetType("GTA.Sim").GetField("Flags", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        Assert.Equal({1, 50.0F, 70.0F, 10.0F, 2.0F}, {flags("fov_channel_script"), flags("car_fov_min"), flags("car_fov_max"), flags("car_fov_start_speed"), flags("car_fov_rate")})
        host.Line("fov")
        Assert.Equal(0, flags("fov_channel_script"))
        ' The slot is cleared first: End frees the buffer the slot table would still point at.
        host.Line("key 4")
        host.Line("key End")
        host.Line("key End")
        ' The first End prints a number and "Deleted" and the second prints "Cant delete", with
        ' the zeros between them.
        Assert.Matches("\d+\nDeleted\n0\n0\nCant delete\n0\n", host.Output.Replace(vbCr, ""))
        ' On foot Z prints no address.
        Game.LocalPlayer.Character.Position = Car().Position + New Vector3(4, 0, 0)
        host.Line("key Z")
        Assert.DoesNotContain("Error in", host.Output)
    End Sub
End Class
