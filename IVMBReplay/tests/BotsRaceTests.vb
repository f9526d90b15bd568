Imports GTA

''' <summary>
''' Bots and the race: carrec001 in slot 1, the shipped ini applied
''' with F9, the Playback menu open; bots spawned, raced, timed and cleared as a player does it.
''' </summary>
Public Class BotsRaceTests

    ''' <summary>
    ''' A fresh host whose mbreplay.ini gets the (pattern, replacement) pairs first, with carrec001
    ''' in slot 1, F9 pressed and the menu's Playback group open.
    ''' </summary>
    Private Shared Function StartRace(ParamArray replace As String()) As GameHost.Host
        Dim h = TestHost.Start()
        Dim ini As String = Game.InstallFolder & "/scripts/mbreplay.ini"
        Dim text As String = File.ReadAllText(ini)
        For i = 0 To replace.Length - 1 Step 2
            text = System.Text.RegularExpressions.Regex.Replace(text, replace(i), replace(i + 1))
        Next
        File.WriteAllText(ini, text)
        ' The AI tick waits for a time of an earlier host's clock, and Delete clears the bots that
        ' earlier hosts left in the mod's shared lists.
        ModType("RRR_Common").GetField("lastTick").SetValue(Nothing, 0)
        Run(h, "wait 30|key Delete|slot 1|load 1 1|key F9|wait 1")
        ToMain(h)
        Run(h, "click")
        Return h
    End Function

    Private Shared Function Bots() As Vehicle()
        Return World.GetAllVehicles().Where(Function(v) v <> Game.LocalPlayer.Character.CurrentVehicle).ToArray()
    End Function

    Private Shared Function RecPos(v As Vehicle) As Single
        Return Native.Function.Call(Of Single)("FIND_POSITION_IN_RECORDING", v)
    End Function

    Private Shared Function SlotStatus() As Integer
        Return MemBiter.Functions.GetInt(16 + &HC, MemBiter.Functions.getBase2 + GameProcess.Image.RecordingSlots)
    End Function

    <Fact>
    Public Sub PlaybackMenuSpawnsPausedBotsFromTheIniUpToMaxDrivers()
        Dim h = StartRace()
        ' Play with AI, Play default, Play looped, then one more than MAX_DRIVERS (3) allows.
        Run(h, "wheel 1|click|wheel 1|click|wheel 1|click|2*wheel -1|click|wait 20")
        Assert.Contains("Cannot create more vehicles. Set max drivers in ini.", h.Screen())
        Assert.Contains("Unpause playback", h.Screen())
        Dim b = Bots()
        Assert.Equal({"SULTAN", "ADMIRAL", "BANSHEE"}.Select(Function(m) New Model(m).Hash), b.Select(Function(v) v.Model.Hash))
        Assert.Equal({"M_Y_MULTIPLAYER", "IG_ROMAN", "IG_JACOB"}.Select(Function(m) New Model(m).Hash), b.Select(Function(v) v.GetPedOnSeat(VehicleSeat.Driver).Model.Hash))
        Assert.Equal(1, b(1).Color.Index)
        Assert.Equal(27, b(2).FeatureColor2.Index)
        ' AI_CAR_COMPONENTS BOT_0=1: only extra 1 is on.
        Assert.True(b(0).Extras(1).Enabled)
        Assert.False(b(0).Extras(2).Enabled)
        For Each v In b
            Assert.True(Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", v, 1))
            Assert.Equal(0.0F, RecPos(v))
            Assert.Equal(New Vector3(50, 400, 14.85F).ToString(), v.Position.ToString())
        Next
        Assert.Contains("Niko", h.Screen())
    End Sub

    <Fact>
    Public Sub F9WithARaisedMaxDriversReadsEveryBotAndSpawnsUpToIt()
        ' The start filled the per-driver lists for MAX_DRIVERS=3; F9 reads 12 and BOT_11.
        Dim h = StartRace("MAX_DRIVERS=3", "MAX_DRIVERS=12", "BOT_3=INFERNUS", "BOT_3=INFERNUS" & vbLf & "BOT_11=BANSHEE")
        Run(h, "2*wheel 1|13*click|wait 20")
        Assert.Contains("Cannot create more vehicles. Set max drivers in ini.", h.Screen())
        Dim b = Bots()
        Assert.Equal(12, b.Length)
        Assert.Equal(New Model("BANSHEE").Hash, b(11).Model.Hash)
    End Sub

    <Fact>
    Public Sub SpawningNeedsALoadedSlotAndAValidModel()
        Dim h = StartRace("BOT_0=SULTAN", "BOT_0=NOCAR", "DEFAULT_MODEL=PLAYER", "DEFAULT_MODEL=NOCAR")
        Run(h, "wheel 1|click|slot 2|wait 1|click|wait 1")
        Assert.Contains("Bot was not created. Invalid model or not enough models in a user list.", h.Output)
        Assert.Contains("# Slot 2 # ~w~null", h.Screen())
        Assert.Empty(Bots())
    End Sub

    <Fact>
    Public Sub PauseTogglesEveryBotAndTheyRaceAtTheirMultiplier()
        Dim h = StartRace()
        Run(h, "wheel 1|2*click|4*wheel 1|click|wait 28")
        Assert.Contains("Pause playback", h.Screen())
        Dim b = Bots()
        ' 30 frames of 33 ms: multiplier 100 is the recorded speed, 98 a little slower.
        Assert.InRange(RecPos(b(0)), 980, 1000)
        Assert.InRange(RecPos(b(1)), 960, 975)
        Run(h, "click|wait 10")
        Dim p = RecPos(b(0))
        Run(h, "wait 10")
        Assert.Equal(p, RecPos(b(0)))
    End Sub

    <Fact>
    Public Sub AiTickSlowsInCurvesReloadsLostBotsAndKeysKeepTheRecordedSpeed()
        ' The hit check off must leave the dangerous curves on.
        Dim h = StartRace("AI_DISABLE_HIT_CHECK=False", "AI_DISABLE_HIT_CHECK=True")
        Run(h, "wheel 1|3*click|4*wheel 1|click|wait 60|13*key Oemplus|wait 30")
        Assert.Matches("Niko ~y~(ThinksDangerousCurveIsAhead|EnteredDangerousCurve)", h.Screen())
        Dim b = Bots()
        For Each keys In {"key Q", "key Z|key U"}
            Dim p = RecPos(b(0))
            Run(h, keys & "|wait 2")
            Assert.InRange(RecPos(b(0)) - p, 1, 200)
        Next
        ' Bot 2 upside down, bot 1's playback stopped: flagged and restarted from the start.
        b(2).Rotation = New Vector3(180, 0, b(2).Heading)
        Native.Function.Call("STOP_PLAYBACK_RECORDED_CAR", b(1))
        Run(h, "wait 10")
        Assert.Contains("Jacob ~y~isRespawning Stuck", h.Screen())
        Assert.InRange(RecPos(b(1)), 1, 400)
        b(2).Rotation = New Vector3(0, 0, b(2).Heading)
        Run(h, "wait 10")
        Assert.InRange(RecPos(b(2)), 1, 400)
        Run(h, "tel 30|tel x")
        Assert.Contains("Repositioning car to record 1 : X:50 Y:400 Z:14.85", h.Output)
        Assert.DoesNotContain("Error in console command tel", h.Output)
    End Sub

    <Fact>
    Public Sub LapsUpdateBestTimesAndHighScoresListThem()
        ' Every playback percentage at 300 so that a bot lap (over 15 s) fits in 600 frames.
        Dim h = StartRace("(AI_SPEED_FIX\w*|AI_BREAK_FIX)=\d+", "$1=300")
        Run(h, "wheel 1|2*click|4*wheel 1|click|key H")
        ' The player crosses the finish line (point 5) twice, 100 frames apart, then once slower.
        Dim car = Game.LocalPlayer.Character.CurrentVehicle
        car.Heading = -90
        For Each wait In {2, 100, 2, 200, 2}
            car.Position = If(car.Position.Y = 400, New Vector3(70, 450, 15), New Vector3(70, 400, 15))
            Run(h, "wait " & wait)
        Next
        Run(h, "wait 330")
        Assert.Contains("Best time updated for player", h.Output)
        Assert.Contains("Best time bad 3366 : 6666", h.Output)
        Assert.Contains("Best time updated for Niko", h.Output)
        Assert.Contains("Best time updated for Roman", h.Output)
        Run(h, "key F12|key OemMinus|3*wheel 1|click|wheel 1|click")
        Dim scores = File.ReadAllText(Game.InstallFolder & "/scripts/mbreplay/scores/hscores.dat")
        Assert.Contains("1=,0,2,4", scores)
        Assert.Contains("SULTAN=,0,2", scores)
        Run(h, "click|wait 1")
        Assert.Contains("PLAYER | SULTAN | ~y~00:00:03", h.Screen())
        Assert.Contains("Roman | ADMIRAL | ~y~00:00:20", h.Screen())
        ' A result keeps the day it was set.
        Run(h, "click|wait 1")
        Assert.Contains("Date: ~g~" & Date.UtcNow.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture), h.Screen())
        Run(h, "key OemMinus|wheel 1|click|wait 1")
        Assert.Contains("Niko | SULTAN", h.Screen())
        Assert.DoesNotContain("Roman", h.Screen())
        Run(h, "key OemMinus|3*wheel 1|click|wait 1")
        Assert.Contains("Current race", h.Screen())
        Assert.Contains("Jacob | ~y~00:10:00", h.Screen())
    End Sub

    <Fact>
    Public Sub DeleteAndUnloadClearTheRaceAndANewOneCanStart()
        Dim h = StartRace()
        Run(h, "wheel 1|3*click|key F6|wait 1")
        Assert.False(Game.LocalPlayer.CanControlCharacter)
        Run(h, "key LControlKey+Delete|wait 1")
        Assert.True(Game.LocalPlayer.CanControlCharacter)
        Assert.Empty(Bots())
        Assert.Equal(0, SlotStatus())
        ' The bot lists were emptied too: three bots fit again.
        Run(h, "load 1 1|wait 1|3*click")
        Assert.Equal(3, Bots().Length)
        Run(h, "key Delete|wait 1")
        Assert.Empty(Bots())
        ' One bot and the markers of Extras > Exprimental path, then the main menu's UNLOAD.
        Run(h, "load 1 1|wait 1|click|key OemMinus|3*wheel 1|click|5*wheel 1|click|wait 5")
        Assert.Single(Bots())
        Assert.NotEmpty(World.GetAllObjects())
        ToMain(h)
        Run(h, "4*wheel 1|click")
        Assert.Empty(Bots())
        Assert.Empty(World.GetAllObjects())
        Assert.Equal(0, SlotStatus())
    End Sub

End Class
