Imports GTA

''' <summary>
''' Free camera and spectating, pausing the game, timecycle and handling editors.
''' </summary>
Public Class CameraPauseEditorTests
    ' The stand-in's world state that no GTA member shows (timecycle modifier, pause).
    Private Shared Function World(name As String) As Object
        ' Reads a private static field of GTA.Sim by reflection, found through the assembly that
        ' defines Game; if the type or field name is missing, GetType or GetField gives Nothing
        ' and the chained call throws.
        Return GetType(Game).Assembly.GetType("GTA.Sim").GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
    End Function

    Private Shared Function Shows(host As GameHost.Host, line As String) As Boolean
        ' Splits the screen dump on Environment.NewLine; a line matches when it equals the text
        ' exactly or continues only with a colour suffix, so tinted and untinted rows both count
        ' but a longer label that merely starts the same way does not.
        Return host.Screen().Split({Environment.NewLine}, StringSplitOptions.None).Any(Function(l) l = line Or l.StartsWith(line & " colour="))
    End Function

    Private Shared Sub Click(host As GameHost.Host)
        ' Each edge is followed by one frame, so a tick sees the button down before it sees it up;
        ' the wheel handling in the menu only runs on ticks where the left button is up.
        host.Line("mouse left down") : host.Line("wait 1") : host.Line("mouse left up") : host.Line("wait 1")
    End Sub

    ' Opens the menu when closed, then steps with = until the group's title is drawn.
    Private Shared Sub Menu(host As GameHost.Host, title As String)
        host.Line("wait 1")
        ' "text 0.055 0.2 " is the row where a group title is drawn, so its absence means the menu
        ' is closed and F1 opens it.
        If Not host.Screen().Contains("text 0.055 0.2 ") Then host.Line("key F1")
        ' The title is checked before each step, so an already shown group costs no key; after 18
        ' checks the test fails with the title it wanted.
        For i = 0 To 17
            If Shows(host, "text 0.055 0.2 " & title) Then Exit Sub
            host.Line("key Oemplus")
        Next
        Assert.True(False, "menu " & title & " not reached")
    End Sub

    ' Clears what earlier hosts left (Delete), loads carrec001 into slot 1 and spawns bots from
    ' Playback → Play with AI (they wait on the grid, the race paused).
    Private Shared Function Start(bots As Integer) As GameHost.Host
        Dim host = TestHost.Start()
        ' Order matters: Delete clears before the slot is chosen, the recording is loaded into it,
        ' and F9 then applies the ini to that loaded race.
        host.Line("wait 2") : host.Line("key X") : host.Line("key Delete") : host.Line("slot 1") : host.Line("load 1 1") : host.Line("key F9")
        If bots > 0 Then
            ' The first click opens the group and one wheel step lands on its spawn entry, so each
            ' later click adds one bot; F1 closes the menu again.
            Menu(host, "Main Menu") : Click(host) : host.Line("wheel 1")
            For i = 1 To bots : Click(host) : Next
            host.Line("key F1")
        End If
        Return host
    End Function

    Private Shared Function Near(a As Vector3, b As Vector3) As Boolean
        ' Positions within 0.01 units count as equal, which absorbs float rounding in camera and
        ' car moves.
        Return a.DistanceTo(b) < 0.01
    End Function

    <Fact>
    Public Sub F6FreeCameraMovesWarpsAboveSharpCurvesAndGivesControlBack()
        Dim host = Start(0)
        Dim gameCamPosition = Game.CurrentCamera.Position
        host.Line("key F6")
        Dim cam = Game.CurrentCamera
        Assert.True(cam.isActive And Near(gameCamPosition, cam.Position))
        host.Line("hold W") : host.Line("wait 5") : host.Line("release W") : host.Line("move 20 0")
        Assert.False(Game.LocalPlayer.CanControlCharacter)
        ' Five frames of W at step 1 give 5 units along the camera direction, here +Y; the mouse
        ' move of 20 turns the heading by 20 * 0.5 = 10 degrees toward lower values, so 0 becomes
        ' -10.
        Assert.True(Near(gameCamPosition + New Vector3(0, 5, 0), cam.Position))
        Assert.Equal(-10.0F, cam.Heading, 2)
        Dim here = cam.Position
        ' Each command fails one of warpCamToNextCurve's checks (not a number, index out of range,
        ' negative, two arguments), so the camera must not move.
        For Each wrong In {"warp abc", "warp 99", "warp -1", "warp 0 1"}
            host.Line(wrong)
        Next
        Assert.True(Near(here, cam.Position))
        ' Each warp puts the camera 10 above a sharp curve that the track drawing shows (r=24).
        Dim spots As New List(Of Vector3)
        For Each k In {"warp 0", "key NumPad7", "key NumPad9", "key NumPad7"}
            host.Line(k) : host.Line("wait 1")
            spots.Add(cam.Position)
            Assert.Matches(String.Format(Globalization.CultureInfo.InvariantCulture, "checkpoint {0:0.###} {1:0.###} \S+ r=24", cam.Position.X, cam.Position.Y), host.Screen())
            Assert.InRange(cam.Position.Z, 23.0F, 26.5F)
        Next
        ' The NumPad9 step and the NumPad7 step after it are expected to cancel, bringing the
        ' camera back to the curve it had before.
        Assert.True(Near(spots(1), spots(3)) And Not Near(spots(1), spots(2)))
        ' No bot to point the camera at.
        host.Line("key Oemcomma") : host.Line("key OemPeriod")
        Assert.DoesNotContain("Error in", host.Output)
        host.Line("key F6")
        ' The second F6 turns the camera off and must hand control and visibility back to the
        ' player.
        Assert.False(Game.CurrentCamera.isActive)
        Assert.True(Game.LocalPlayer.CanControlCharacter And Game.LocalPlayer.Character.Visible)
    End Sub

    <Fact>
    Public Sub CameraPointsAtPlayersCarAndAtTheSelectedOrNearestBotUntilX()
        Dim host = Start(2)
        host.Line("key LControlKey+V") : host.Line("wait 1")
        Dim cam = Game.CurrentCamera
        Dim car = Game.LocalPlayer.Character.CurrentVehicle
        Assert.True(cam.isActive)
        ' The heading must match, to one decimal place, the direction from the camera to the
        ' player's car.
        Assert.Equal(Helper.DirectionToRotation(car.Position - cam.Position).Z, cam.Heading, 1)
        Const centre As String = "draw 640 [\d.]+ \S"
        host.Line("key OemPeriod") : host.Line("key OemPeriod") : host.Line("wait 1")
        Assert.Contains("Selected bot 1", host.Screen())
        ' The selected bot's name is drawn at the screen's centre when the camera looks at it.
        Assert.Matches(centre, host.Screen())
        host.Line("key Oemcomma") : host.Line("wait 1")
        Assert.Contains("Selected bot 0", host.Screen())
        Assert.Matches(centre, host.Screen())
        ' X releases the aim; a move of 200 then turns the view 100 degrees away, which only works
        ' because movement handling is skipped while the camera is pointed.
        host.Line("key X") : host.Line("move 200 0")
        Assert.DoesNotMatch(centre, host.Screen())
        host.Line("key LControlKey+Z") : host.Line("wait 1")
        Assert.Matches(centre, host.Screen())
        host.Line("key X") : host.Line("move 200 0")
        ' A right click re-aims at the selected bot just as Ctrl+Z did.
        host.Line("mouse right down") : host.Line("wait 1") : host.Line("mouse right up") : host.Line("wait 1")
        Assert.Matches(centre, host.Screen())
        host.Line("key X")
        Dim here = cam.Position
        ' Once unpointed, S moves the camera again, so its position must change.
        host.Line("hold S") : host.Line("wait 3") : host.Line("release S")
        Assert.False(Near(here, cam.Position))
        host.Line("key F6")
    End Sub

    <Fact>
    Public Sub PauseKeyStopsTheWorldEvenWithBotsOnTheGridAndTheSameKeyResumes()
        Dim host = Start(1)
        ' Twenty frames of W give the car speed before the pause, so a still position afterwards
        ' shows the world stopped and not just an idle car.
        host.Line("hold W") : host.Line("wait 20") : host.Line("release W")
        host.Line("key Pause")
        Assert.Contains("GAME SIMULATION PAUSED", host.Screen())
        Dim car = Game.LocalPlayer.Character.CurrentVehicle
        Dim here = car.Position
        host.Line("wait 10")
        Assert.True(Near(here, car.Position) And CBool(World("Paused")))
        host.Line("key Pause")
        Assert.Contains("GAME SIMULATION UNPAUSED", host.Screen())
        host.Line("wait 5")
        Assert.False(Near(here, car.Position))
    End Sub

    <Fact>
    Public Sub TimecycleCommandSelectorAndEditorSetModifiersAndFieldsInMemory()
        Dim host = Start(0)
        host.Line("timecyc sepia")
        Assert.Equal("sepia", World("Timecycle"))
        host.Line("timecyc")
        ' With no argument the command clears the modifier to Nothing.
        Assert.Null(World("Timecycle"))
        Menu(host, "Extras")
        For Each k In {"wheel 1", "wheel 1", "wheel 1"} : host.Line(k) : Next
        Click(host)
        ' Rows start at y 0.25 and step by 0.035, so the sixth row sits at 0.425.
        For Each row In {"0.25 sepia", "0.285 drunk", "0.32 NightVision", "0.355 hospital_lobby", "0.39 subway", "0.425 interior_dark"}
            Assert.True(Shows(host, "text 0.055 " & row), row)
        Next
        ' Two wheel steps from the first row select the third, NightVision at 0.32.
        host.Line("wheel 1") : host.Line("wheel 1") : Click(host)
        Assert.Equal("NightVision", World("Timecycle"))
        ' Edit timecycle: NightVision is entry 2 of the table; Far clip (row 1) is at +8, step 100.
        Dim farClip = GameProcess.Image.Base + GameProcess.Image.TimecycleTable + 2 * GameProcess.Image.TimecycleEntry + 8
        Dim before = MemBiter.Functions.GetFloat(0, farClip)
        host.Line("key OemMinus") : host.Line("wheel 1")
        Assert.True(Shows(host, "text 0.055 0.2 NightVision") And Shows(host, "text 0.055 0.285 Far clip"))
        host.Line("hold LShiftKey") : host.Line("wheel 1") : host.Line("release LShiftKey")
        Assert.Equal(before + 100, MemBiter.Functions.GetFloat(0, farClip))
        ' PageDown sets the edited entry's modifier and the editor stays on that entry.
        host.Line("hold PageDown") : host.Line("wait 1") : host.Line("release PageDown") : host.Line("wait 1")
        Assert.True(Shows(host, "text 0.055 0.2 NightVision"))
        ' Back in Set timecycle the whole table is listed again, first row first.
        host.Line("key Oemplus")
        Assert.True(Shows(host, "text 0.055 0.25 sepia"))
        ' With entry 1 unnamed, row 1 is NightVision and the editor opens entry 2.
        Runtime.InteropServices.Marshal.WriteInt32(New IntPtr(farClip - 8 - GameProcess.Image.TimecycleEntry), 12345)
        host.Line("key OemMinus") : host.Line("key Oemplus") : host.Line("wheel 1") : Click(host) : host.Line("key OemMinus")
        Assert.True(Shows(host, "text 0.055 0.2 NightVision"))
    End Sub

    <Fact>
    Public Sub HandlingEditorEditsTheSelectedBotsCarElseThePlayersAfterV()
        Dim host = Start(2)
        host.Line("key F6") : host.Line("key F6") : host.Line("key OemPeriod")
        Menu(host, "Extras") : Click(host)
        ' Bot 1 drives an ADMIRAL (handling entry 0), the player a SULTAN (entry 1); Mass at +16.
        Dim mass = Function(i As Integer) MemBiter.Functions.GetFloat(16, GameProcess.Image.Base + GameProcess.Image.HandlingArray + i * GameProcess.Image.HandlingEntry)
        Dim admiral = mass(0), sultan = mass(1)
        host.Line("wheel 1")
        Assert.True(Shows(host, "text 0.055 0.2 ADMIRAL"))
        host.Line("hold LShiftKey") : host.Line("wheel -1") : host.Line("release LShiftKey")
        Assert.Equal(admiral - 100, mass(0))
        ' V switches the editor from the selected bot's car to the player's, and the next
        ' assertion checks the bot's earlier edit is left as it was.
        host.Line("key V") : host.Line("hold LShiftKey") : host.Line("wheel 1") : host.Line("release LShiftKey")
        Assert.True(Shows(host, "text 0.055 0.2 SULTAN"))
        Assert.Equal(sultan + 100, mass(1))
        Assert.Equal(admiral - 100, mass(0))
    End Sub

    <Fact>
    Public Sub HandlingEditorOnFootWithoutBotsEditsNothing()
        Dim host = Start(0)
        ' The character is set 4 units along X from its car's position, and the edit that follows
        ' must log no console error.
        Game.LocalPlayer.Character.Position = Game.LocalPlayer.Character.CurrentVehicle.Position + New Vector3(4, 0, 0)
        Menu(host, "Extras") : Click(host) : host.Line("hold LShiftKey") : host.Line("wheel 1") : host.Line("release LShiftKey")
        Assert.DoesNotContain("Error in", host.Output)
    End Sub
End Class
