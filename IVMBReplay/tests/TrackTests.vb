Imports GTA

''' <summary>
''' Recording and export, the track display, track point editing and settings,
''' given as a player gives them: keys, mouse, menus and console lines.
''' </summary>
Public Class TrackTests

    Private Shared Function Recordings() As String
        ' The path ends in a slash so file names can be appended directly.
        Return Game.InstallFolder & "/scripts/mbreplay/recordings/"
    End Function

    Private Shared Function ModField(typeName As String, name As String) As Object
        ' Passing Nothing as the target means only shared fields can be read this way.
        Return ModType(typeName).GetField(name).GetValue(Nothing)
    End Function

    ' A fresh host with no bots, the menu closed and carrec040.rrr: 30 frames 5 apart going north
    ' from (0, 50, 0), ahead of the player, 200 ms apart, gas 0.5 and brake from frame 24 on.
    Private Shared Function StartWithTrack() As GameHost.Host
        Dim h = TestHost.Start()
        ' VB arrays run to their upper bound, so 32 × 30 gives 961 bytes: 30 frames of 32 and one
        ' trailing byte, the same layout the export check expects of an .rrr.
        Dim b(32 * 30) As Byte
        For i = 0 To 29
            ' Each frame holds its time as a UInt32 at byte 0, so frame 29 sits at 5800 ms. X is a
            ' float at byte 20, Y at byte 24, and Z at 28 stays 0.
            BitConverter.GetBytes(CUInt(i * 200)).CopyTo(b, 32 * i)
            b(32 * i + 14) = 127
            b(32 * i + 17) = 50
            If i >= 24 Then b(32 * i + 18) = 100
            BitConverter.GetBytes(0.0F).CopyTo(b, 32 * i + 20)
            ' Y is 50 + 5i, so frame 24, the first braking frame, sits at Y 170 and frame 29 at Y
            ' 195.
            BitConverter.GetBytes(50 + i * 5.0F).CopyTo(b, 32 * i + 24)
        Next
        File.WriteAllBytes(Recordings() & "carrec040.rrr", b)
        Run(h, "wait 5|key Delete|slot 1|wait 1")
        ' A menu title row on screen means the menu is open, and F1 closes it.
        If h.Screen().Contains("text 0.055 0.2 ") Then Run(h, "key F1")
        Return h
    End Function


    <Fact>
    Public Sub F10RecordsTheDriveAndHomeExportsAsksBeforeOverwritingAndTheRrrPlaysBack()
        Dim h = StartWithTrack()
        Dim car As Vehicle = Game.LocalPlayer.Character.CurrentVehicle
        ' The player is moved 4 units beside the car so that F10 meets the on-foot case first.
        Game.LocalPlayer.Character.Position = car.Position + New Vector3(4, 0, 0)
        Run(h, "key F10")
        Assert.Contains("Please enter vehicle to start recording.", h.Screen())
        Game.LocalPlayer.Character.WarpIntoVehicle(car, VehicleSeat.Driver)

        Run(h, "file 31|key F10")
        ' F10 toggles, so if the first press left recording off, a second press starts it.
        If h.Screen().Contains("recording: False") Then Run(h, "key F10")
        ' Holding W, then A, then S gives a drive with a turn and some braking, which the point
        ' checks below rely on.
        Run(h, "hold W|wait 110|hold A|wait 30|release A|release W|hold S|wait 10")
        Assert.Contains("rect 0.5 0.25 0.24 0.05 200,20,20,200", h.Screen())
        Run(h, "release S|key F10|wait 2|key Home|wait 1")
        Assert.Contains("rect 0.5 0.25 0.24 0.05 20,20,20,200", h.Screen())
        ' x y z heading speed brake gas, a point every REC_DENSITY (3) metres or more
        Dim pts = File.ReadAllLines(Recordings() & "31.txt").Select(Function(l) l.Split(" "c).Select(Function(v) Single.Parse(v)).ToArray()).ToArray()
        Assert.True(pts.Length >= 20)
        For i = 1 To pts.Length - 1
            Assert.True(New Vector3(pts(i)(0), pts(i)(1), pts(i)(2)).DistanceTo(New Vector3(pts(i - 1)(0), pts(i - 1)(1), pts(i - 1)(2))) >= 3)
        Next
        ' The last heading above 20 comes from the turn, a brake value above 0 comes from holding
        ' S, and gas stays above 0 at every point.
        Assert.True(pts.Last()(3) > 20 AndAlso pts.Any(Function(p) p(5) > 0) AndAlso pts.All(Function(p) p(6) > 0))
        ' The .rrr holds 32 bytes per point plus one trailing byte.
        Assert.Equal(32 * pts.Length + 1, CInt(New FileInfo(Recordings() & "carrec031.rrr").Length))
        Assert.Equal(pts.Length, File.ReadAllLines(Recordings() & "carrec031.txt").Length)
        ' The finish line stands over the first point near the end of the track.
        Assert.Contains($"checkpoint {pts(0)(0):0.###} {pts(0)(1):0.###} 2 r=4 type=2", h.Screen())

        File.WriteAllText(Recordings() & "31.txt", "kept")
        Run(h, "key Home|wait 1")
        Assert.Contains("Please press Y or N to confirm overwrite.", h.Screen())
        ' N at the overwrite prompt leaves the existing "kept" file alone, and Y lets Home write
        ' it.
        Run(h, "hold N|wait 1|release N|wait 1")
        Assert.Equal("kept", File.ReadAllText(Recordings() & "31.txt"))
        Run(h, "key Home|hold Y|wait 1|release Y|wait 1")
        Assert.Equal(pts.Length, File.ReadAllLines(Recordings() & "31.txt").Length)

        Run(h, "load 31 2|slot 2|key 3|wait 40")
        Dim at As Vector3 = Game.LocalPlayer.Character.CurrentVehicle.Position
        Assert.True(pts.Min(Function(p) at.DistanceTo(New Vector3(p(0), p(1), p(2)))) < 4)
        ' The car is within 4 units of a recorded point, and its playback position is past 1000,
        ' so it is following the exported recording.
        Assert.True(Native.Function.Call(Of Single)("FIND_POSITION_IN_RECORDING", Game.LocalPlayer.Character.CurrentVehicle) > 1000)
        Run(h, "key 1")
    End Sub

    <Fact>
    Public Sub RecordingMenuStartsStopsAndExports()
        Dim h = StartWithTrack()
        Run(h, "file 32")
        ToMain(h)
        ' One step down from the main menu's first row, the opened group starts with a START row.
        ' The same row reads STOP while recording.
        Run(h, "wheel 1|wait 1|click")
        Assert.Contains("text 0.055 0.25 START", h.Screen())
        Run(h, "click|hold W|wait 40|release W|wait 1")
        Assert.Contains("text 0.055 0.25 STOP", h.Screen())
        ' Two steps below it is the export row, which writes both the .txt and the .rrr. Clicking
        ' it again hits the overwrite prompt.
        Run(h, "click|wheel 1|wait 1|wheel 1|wait 1|click")
        Assert.True(File.Exists(Recordings() & "32.txt") AndAlso File.Exists(Recordings() & "carrec032.rrr"))
        Run(h, "click")
        Assert.Contains("Please press Y or N to confirm overwrite.", h.Screen())
        Run(h, "hold N|wait 1|release N|key F1")
    End Sub

    <Fact>
    Public Sub ExportAfterAFilesImportWritesTheImportedPointsAndAFailedExportDoesNotBlockTheNext()
        Dim h = StartWithTrack()
        ' Recording on, carrec001 imported with its 001.txt from the Files menu, recording off.
        Run(h, "key F10|file 1")
        ToMain(h)
        Run(h, "3*click|key F1|key F10")
        ' Writing "kept" first makes the export go through the Y confirmation.
        File.WriteAllText(Recordings() & "001.txt", "kept")
        Run(h, "key Home|hold Y|wait 1|release Y|wait 1")
        ' The import keeps 330 of the file's 359 points (REC_DENSITY).
        Dim exported = File.ReadAllLines(Recordings() & "001.txt")
        Assert.Equal(330, exported.Length)
        Assert.DoesNotContain("Error in", h.Output)
        ' Without its folder the export fails; once the folder is back the next one writes.
        Directory.Delete(Recordings(), True)
        Run(h, "key Home|wait 1")
        Directory.CreateDirectory(Recordings())
        Run(h, "key Home|wait 1")
        ' The second export writes the same 330 lines the first one did.
        Assert.Equal(exported, File.ReadAllLines(Recordings() & "001.txt"))
    End Sub

    <Fact>
    Public Sub TrackCurvesMarkersAndBotNamesAreShown()
        Dim h = StartWithTrack()
        Run(h, "load 40 1|wait 1")
        Dim s = h.Screen()
        Assert.Contains("checkpoint 0 50 0 r=1.2 100,30,255", s)
        Assert.Contains("checkpoint 0 50 0 r=2.4 0,200,0", s)
        ' The red marker at 0 170 0 is frame 24 (50 + 24 × 5), where the brake starts.
        Assert.Contains("checkpoint 0 170 0 r=10 255,0,0,", s)
        Run(h, "key F7|wait 1")
        Assert.DoesNotContain("checkpoint 0 ", h.Screen())
        ' F7 hides the track markers and a second F7 shows them again.
        Run(h, "key F7|test|wait 1")
        Assert.Contains("checkpoint 0 170 0 r=10 255,0,0,", h.Screen())

        ToMain(h)
        Run(h, "3*wheel 1|click|5*wheel 1|click|wait 30")
        Dim markers = World.GetAllObjects()
        ' The menu rows clicked here leave 29 objects in the world, 5 of them MARKER2 models.
        Assert.Equal(29, markers.Length)
        Assert.Equal(5, markers.Count(Function(o) o.Model.Hash = Game.GenerateHash("MARKER2")))

        Run(h, "key F9")
        ToMain(h)
        Run(h, "click|wheel 1|wait 1|wheel 1|wait 1|click|wait 3")
        Assert.Matches("draw -?\d+ -?\d+ Niko", h.Screen())
        ' With the track's 040.ini saying SHOW_AI_NAMES=False, bots started by F9 have no names
        ' drawn.
        File.WriteAllText(Game.InstallFolder & "/scripts/mbreplay/040.ini", "[PLAYBACK]" & vbLf & "SHOW_AI_NAMES=False" & vbLf & "[AI_NAMES]" & vbLf & "BOT_0=Niko" & vbLf)
        Run(h, "key F9|wait 2")
        Assert.DoesNotContain("draw ", h.Screen())
        Run(h, "key F1|key Delete")
    End Sub

    <Fact>
    Public Sub HoldingRInTheFreeCameraMovesTheEditedPositionAndTheWheelStepsThePoint()
        Dim h = StartWithTrack()
        ' The track is loaded, Ctrl+Delete is pressed, the track is loaded again, and then F6 and
        ' held R move the edited point on screen, starting at 0 51 0.
        Run(h, "load 40 1|key LControlKey+Delete|load 40 1|key F6|hold R|wait 1")
        Assert.Contains("checkpoint 0 51 0 r=2.3 100,30,255", h.Screen())
        Run(h, "move 2 0|move 0 -2")
        ' "move 2 0" shifted X by 10 and "move 0 -2" shifted Y by 10.
        Assert.Contains("checkpoint 10 61 0 r=2.3 100,30,255", h.Screen())
        ' After the 52 steps the selected point is at Y 180, with green at 160 and the finish over
        ' the first point at height 2.
        Run(h, "52*wheel -1|wait 1|wait 1")
        Dim s = h.Screen()
        Assert.Contains("checkpoint 0 180 0 r=1.2 100,30,255", s)
        Assert.Contains("checkpoint 0 180 0 r=2.4 255,0,0", s)
        Assert.Contains("checkpoint 0 160 0 r=0.6 0,200,0", s)
        Assert.Contains("checkpoint 0 50 2 r=4 type=2", s)
        Run(h, "wheel 1|wait 1|release R|wheel 1|wait 1|wait 1")
        ' A wheel step without R held moves the selection from Y 180 to Y 175.
        Assert.Contains("checkpoint 0 175 0 r=1.2", h.Screen())
        Run(h, "key F6")
    End Sub

    <Fact>
    Public Sub SettingsComeFromTheIdIniAndMenusAndConsoleChangeThem()
        Dim h = StartWithTrack()
        File.WriteAllText(Game.InstallFolder & "/scripts/mbreplay/5.ini", String.Join(vbLf,
            "[GENERAL]", "REC_DENSITY=6", "REC_NAME=Track Five", "DIR_PATH=\mbreplay\other\", "[COMMANDS]", "MENU_OPEN=F2",
            "[GUI]", "RECT_COLOR=200,0,0,255", "[PLAYBACK]", "AI_DISABLE_HIT_CHECK=True",
            "AI_DISABLE_DANGEROUS_CURVES=False", "[AI_NAMES]", "BOT_0=Zed", "[BEST_TIMES]", "Zed=1000"))
        Directory.CreateDirectory(Game.InstallFolder & "/scripts/mbreplay/other")
        ' DIR_PATH points loads at mbreplay\other, so carrec041 is only found there.
        File.Copy(Recordings() & "carrec040.rrr", Game.InstallFolder & "/scripts/mbreplay/other/carrec041.rrr")
        Run(h, "load 40 1|file 5|key F9|wait 1")
        Assert.Contains("loading: \scripts\mbreplay\5.ini", h.Output)
        Assert.Contains("text 0.45 0.243 Track Five", h.Screen())
        ' The one BEST_TIMES entry gives one high score.
        Assert.Contains("Loaded 1 high scores...1", h.Output)
        Assert.False(CBool(ModField("RRR_Common", "AI_DISABLE_DANGEROUS_CURVES")))
        Assert.Equal("Zed", ModField("RRR_Common", "BOT_NAMES")(0))
        Run(h, "load 41 3")
        Assert.DoesNotContain("File does not exists", h.Output)
        Run(h, "key F2")
        ' MENU_OPEN=F2 opens the menu, and RECT_COLOR 200,0,0,255 from the ini is drawn as
        ' 0,0,255,200.
        Assert.Contains("rect 0.175 0.215 0.25 0.033 0,0,255,200", h.Screen())
        ToMain(h)
        Run(h, "wheel 1|wait 1|wheel 1|wait 1|click|wheel 1|wait 1")
        Assert.Contains("Rec density: 6", h.Screen())
        Run(h, "hold LShiftKey|wheel -1|release LShiftKey|wait 1")
        ' The density starts at the ini's 6, and one shift step adds 0.5, giving 6.5.
        Assert.Contains("Rec density: 6.5", h.Screen())
        Run(h, "key F2")

        ' F12, a switch to file id 6, then F12 again writes 5.ini with the values checked below
        ' and creates a new 6.ini.
        Run(h, "key F12|file 6|key F12")
        Dim ini5 = File.ReadAllText(Game.InstallFolder & "/scripts/mbreplay/5.ini")
        Assert.Contains("BOT_0=SULTAN", ini5)
        Assert.Contains("AI_SPEED_FIX=100", ini5)
        Assert.Contains("BOT_0=IG_NIKO", ini5)
        Assert.Contains("Creating new config...", h.Output)
        Assert.Contains("Brucie=600000", File.ReadAllText(Game.InstallFolder & "/scripts/mbreplay/6.ini"))

        ' The bad arguments "abc", "x" and "3 4" are refused, as is "f 0.5 1". Only "i 2" is
        ' taken, so IntValue ends at 2 and no Float line is printed until a valid speed is given.
        Run(h, "speed abc|f 0.5 1|i x|i 2|i 3 4")
        Assert.DoesNotContain("Float :", h.Output)
        Assert.Equal(2.0F, CSng(ModField("Common", "IntValue")))
        Run(h, "speed 0.25")
        Assert.Contains("Float :  0.25", h.Output)
        ' The float and integer values are put back to 0.05 and 0.
        Run(h, "f 0.05|i 0")
    End Sub

    <Fact>
    Public Sub PlaybackSettingsApplyFrictionToTheBots()
        Dim h = StartWithTrack()
        Run(h, "load 40 1")
        ToMain(h)
        Run(h, "click|wheel 1|wait 1|wheel 1|wait 1|click|wait 2|4*wheel 1|wait 1|click")
        Assert.Contains("text 0.055 0.2 Playback settings", h.Screen())
        Run(h, "hold LShiftKey|wheel 1|wait 1|wheel 1|release LShiftKey|wait 1|wheel 1|wait 1|wheel 1|wait 1|hold LShiftKey|wheel 1|release LShiftKey|wait 1")
        ' Alternating shift and plain wheel steps on the playback settings rows end with friction
        ' set to 1.5.
        Assert.Contains("Setting friction to: 1.5", h.Screen())
        Run(h, "wheel 1|wait 1|click")
        ' The bot is the one vehicle other than the player's car. The two asserted floats are read
        ' from fixed offsets of its memory.
        Dim bot = World.GetAllVehicles().First(Function(v) v <> Game.LocalPlayer.Character.CurrentVehicle)
        Assert.Equal(7.0F, MemBiter.Functions.GetFloat(&H1828, bot.MemoryAddress))
        Assert.Equal(8.0F, MemBiter.Functions.GetFloat(&H1998, bot.MemoryAddress))
        ' F1 closes the menu and Delete follows, as in StartWithTrack.
        Run(h, "key F1|key Delete")
    End Sub
End Class
