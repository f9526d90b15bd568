''' <summary>
''' Menus, help and tips and the HUD. The menu's shared state outlives a Host, so
''' each test starts it closed on the main menu and leaves it so.
''' </summary>
Public Class MenuTests

    ''' <summary>A fresh Host whose mbreplay.ini has the given "KEY=value" lines replaced.</summary>
    Private Shared Function Start(ParamArray ini() As String) As GameHost.Host
        ' With no ini lines the host is only reset; otherwise the copied mbreplay.ini is rewritten
        ' and a second Host is built on the same install folder, so the edited values are the ones
        ' that host works with.
        Dim host = TestHost.Start()
        If ini.Length = 0 Then Return Reset(host)
        Dim path As String = IO.Path.Combine(GTA.Game.InstallFolder, "scripts", "mbreplay.ini")
        ' Each file line is kept unless an argument has the same key. For example, "MENU_OPEN=F2"
        ' has key "MENU_OPEN", so the line starting "MENU_OPEN=" becomes "MENU_OPEN=F2". A key
        ' that is not already in the file is never added.
        Dim lines = File.ReadAllLines(path).Select(Function(l) If(ini.FirstOrDefault(Function(s) l.StartsWith(s.Split("="c)(0) & "=")), l)).ToArray()
        File.WriteAllLines(path, lines)
        Return Reset(New GameHost.Host(GTA.Game.InstallFolder))
    End Function

    ''' <summary>
    ''' Reset writes the menu's shared fields directly because they outlive the Host.
    ''' DISPLAY_OPTIONS goes back to False and MENU_GROUP_ID to 0, so the next input meets a closed
    ''' menu on the main group.
    ''' </summary>
    Private Shared Function Reset(host As GameHost.Host) As GameHost.Host
        Dim menu As Type = ModType("GTAMenu")
        For Each f In {"DISPLAY_OPTIONS", "SHOW_LONG_TEXT", "ismouseDOwn", "isWheel", "MENU_GROUP_ID", "LONG_TEXT_DELAY", "dblClickCheck"}
            Dim field = menu.GetField(f)
            ' Each field gets a new instance of its own declared type, which for Boolean and
            ' numeric fields is False or 0.
            field.SetValue(Nothing, Activator.CreateInstance(field.FieldType))
        Next
        host.Line("wait 2")
        Return host
    End Function

    ''' <summary>
    ''' "click" expands into a left press and release with a wait after each, the same sequence
    ''' TestHost.Run uses. Every other line goes to the host unchanged.
    ''' </summary>
    Private Shared Sub Lines(host As GameHost.Host, ParamArray input() As String)
        For Each l In input
            If l = "click" Then
                Lines(host, "mouse left down", "wait 1", "mouse left up", "wait 1")
            Else
                host.Line(l)
            End If
        Next
    End Sub

    Private Shared Function Row(host As GameHost.Host, start As String) As String
        ' First throws when no row starts with the prefix, so a missing row ends the test with an
        ' exception rather than a failed assertion.
        Return host.Screen().Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).First(Function(l) l.StartsWith(start))
    End Function

    <Fact>
    Public Sub MenuKeyWheelClickAndGroupsInTheIniColours()
        Dim host = Start("MENU_OPEN=F2", "SEL_TEXT_COLOR=255,0,0,255")
        Lines(host, "key F1")
        Assert.DoesNotContain("Main Menu", host.Screen())
        ' Rows step 0.035 down from 0.25, so UNLOAD at 0.39 is four steps from PLAYBACK. The fifth
        ' wheel step leaves the selection there, and the highlight rect is centred 0.015 below
        ' that row's text.
        Lines(host, "key F2", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "wheel 1")
        Dim s = host.Screen()
        Assert.Contains("text 0.055 0.2 Main Menu", s)
        Assert.Contains("rect 0.175 0.405 0.25 0.033 255,200,0,200", s)
        Assert.Contains("text 0.055 0.39 UNLOAD colour=0,0,255,255", s)
        Assert.Equal("text 0.055 0.25 PLAYBACK", Row(host, "text 0.055 0.25"))
        ' Two steps back reach the row at 0.32, and clicking it opens Settings, whose rows replace
        ' the main ones.
        Lines(host, "wheel -1", "wheel -1", "click")
        s = host.Screen()
        Assert.Contains("text 0.055 0.2 Settings", s)
        Assert.DoesNotContain("UNLOAD", s)
        ' The default density is 3, and shift with wheel -1 adds 0.5 on the second Settings row,
        ' giving 3.5.
        Lines(host, "wheel 1", "hold LShiftKey", "wheel -1", "release LShiftKey")
        Assert.Contains("text 0.5 0.8 Rec density: 3.5", host.Screen())
        Lines(host, "key OemMinus")
        Assert.Contains("text 0.055 0.2 Recording", host.Screen())
        ' Clicking the first Recording row starts recording, so that row then reads STOP. Clicking
        ' it again stops recording and F2 closes the menu.
        Lines(host, "click")
        Assert.Contains("text 0.055 0.25 STOP", host.Screen())
        Lines(host, "click", "key F2")
        Assert.Contains("You are now recording: False", host.Screen())
        Assert.DoesNotContain("text 0.055 0.2 Recording", host.Screen())
    End Sub

    <Fact>
    Public Sub RowsActInTheirGroupAndTheWheelStaysWithinThem()
        Dim host = Start()
        ' Slot 1 is loaded partway through, so the slot rows clicked later have both a loaded slot
        ' and empty ones. The long wheel runs that follow push past the ends of each group.
        Lines(host, "key F1", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "click", "slot 1", "load 1 1")
        Lines(host, "wheel -1", "wheel -1", "wheel -1", "wheel -1", "click", "wheel 1", "click", "click", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "click", "wheel 1", "wheel 1", "click")
        Assert.Contains("text 0.055 0.2 # Slot 3 # ~w~null", host.Screen())
        Lines(host, "wheel 1", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "click")
        ' The third row of the slot group now ends with a ticked box, while the title above still
        ' reports slot 3 as null.
        Assert.EndsWith("~g~[x]", Row(host, "text 0.055 0.32 Slot 3 #"))
        Lines(host, "key OemMinus", "key OemMinus", "wheel 1", "wheel 1", "wheel 1", "click", "wheel 1", "click")
        For i = 1 To 6 : Lines(host, "wheel 1") : Next
        Dim s = host.Screen()
        Assert.Contains("text 0.055 0.2 High scores", s)
        Assert.Contains("CURRENT RACE colour=0,0,0,255", s)
        Assert.DoesNotContain("Exprimental path", s)
        For i = 1 To 3 : Lines(host, "key Oemplus") : Next
        Lines(host, "wheel 1", "click")
        s = host.Screen()
        Assert.Contains("text 0.055 0.2 AI thoughts", s)
        ' Only the second row at 0.285 lists a bot, and it is ticked. No "Bot: 2" row is drawn.
        Assert.Contains("~g~[x] colour=0,0,0,255", Row(host, "text 0.055 0.285 Bot: 1 ~y~"))
        Assert.DoesNotContain("Bot: 2", s)
        Assert.Contains("Selected bot 1", s)
        Lines(host, "key Oemplus", "key Oemplus", "key Oemplus", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "click", "key OemMinus", "key OemMinus", "key OemMinus")
        Assert.Contains("text 0.055 0.2 AI thoughts", host.Screen())
        Assert.DoesNotContain("Bot: ", host.Screen())
        ' Oemcomma and F1 leave the menu closed for the next test.
        Lines(host, "key Oemcomma", "key F1")
    End Sub

    <Fact>
    Public Sub BackOAndCtrlOShowHelpAndIdleTipsCycle()
        Dim host = Start()
        ' With no recording loaded, Back toggles the general help: once to show it, once to hide
        ' it.
        Lines(host, "slot 7", "file 9", "key Back", "wait 1")
        Assert.Contains("~y~IVMB Replay", host.Screen())
        Lines(host, "key Back", "wait 1")
        Assert.DoesNotContain("~y~IVMB Replay", host.Screen())
        ' Once carrec001 is in slot 1, the same help is titled with the recording's name instead.
        Lines(host, "slot 1", "load 1 1", "key Back", "wait 1")
        Assert.Contains("text 0.12 0.08 ~y~carrec001", host.Screen())
        ' O shows help for the selected row: Unload four steps down, Main menu on the first row.
        Lines(host, "key Back", "key F1", "wheel 1", "wheel 1", "wheel 1", "wheel 1", "key O", "wait 1")
        Assert.Contains("~y~Unload", host.Screen())
        Lines(host, "key O", "wheel -1", "wheel -1", "wheel -1", "wheel -1", "key O", "wait 1")
        Assert.Contains("~y~Main menu", host.Screen())
        Lines(host, "key O", "click", "key O", "wait 1")
        ' Inside the group opened from the first row, the help reports carrec001's 359 frames and
        ' its slot status 1.
        Assert.Contains("text 0.12 0.14 Count: 359", host.Screen())
        Assert.Contains("Status: 1", host.Screen())
        Lines(host, "key O", "key F1", "key LControlKey+O", "wait 1")
        Assert.Contains("~y~Keys", host.Screen())
        ' After 310 waits the Keys help has timed out, the first idle tip is on screen, and info
        ' prints its id.
        Lines(host, "wait 310", "info")
        Assert.DoesNotContain("~y~Keys", host.Screen())
        Assert.Contains("text 0.5 0.8 Press ~y~F1~w~ to open the menu", host.Screen())
        Assert.EndsWith("Current info id is : 1" & Environment.NewLine, host.Output)
        Lines(host, "key Return", "wait 1")
        Assert.Contains("Press ~y~F10~w~", host.Screen())
        Lines(host, "info 7", "wait 2", "info 99", "info")
        Assert.Contains("text 0.5 0.8 ~y~Delete~w~", host.Screen())
        Assert.EndsWith("Current info id is : 8" & Environment.NewLine, host.Output)
        Lines(host, "key PageDown", "wait 1")
        Assert.Contains("Press ~y~F1~w~ to open the menu", host.Screen())
        ' Without the tips file a tip id is not taken.
        File.Delete(GTA.Game.InstallFolder & "/scripts/replay_helper.dat")
        ' Deleting the file before PageDown and info 3 checks that neither command reports an
        ' error without it.
        Lines(host, "key PageDown", "info 3")
        Assert.DoesNotContain("Error in console command info", host.Output)
    End Sub

    <Fact>
    Public Sub HudBarRedWhileRecordingAndHintsFadeAsTheIniSays()
        ' REC_NAME is drawn as the bar title, and HINT_DELAY sets how long hints such as "File
        ' updated to" stay up.
        Dim host = Start("REC_NAME=Sunday Drive", "HINT_DELAY=1000")
        Lines(host, "file 5", "wait 1")
        Assert.Contains("rect 0.5 0.25 0.24 0.05 20,20,20,200", host.Screen())
        Assert.Equal("text 0.44 0.243 Sunday Drive", Row(host, "text 0.44 "))
        Assert.Equal("text 0.5 0.8 File updated to ~y~5", Row(host, "text 0.5 0.8"))
        Lines(host, "key F10", "wait 1")
        ' The bar's fill changes from 20,20,20 to 200,20,20 while F10 has recording on.
        Assert.Contains("rect 0.5 0.25 0.24 0.05 200,20,20,200", host.Screen())
        Lines(host, "key F10", "wait 31")
        ' Thirty-one waits after stopping, the hint is still drawn at alpha 240. Sixteen waits
        ' later it is gone.
        Assert.Contains("You are now recording: False colour=255,255,255,240", host.Screen())
        Lines(host, "wait 16")
        Assert.DoesNotContain("text 0.5 0.8", host.Screen())
        ' This Start copies a new install, so REC_NAME and HINT_DELAY from above do not carry
        ' over. With both flags False nothing at all is drawn.
        host = Start("DISPLAY_GUI=False", "DISPLAY_HINTS=False")
        Lines(host, "file 5", "wait 1")
        Assert.DoesNotContain("text", host.Screen())
    End Sub

End Class
