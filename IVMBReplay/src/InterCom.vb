Imports GTA
Imports MemBiter

''' <summary>
''' Shared state that links the scripts: the recorded lines (BOTS, bot 0 is the one the keys and
''' menus act on), the driver count, the AI speed fixes, the track checkpoints, and the console
''' commands that act on them.
''' </summary>
Module InterCom

    Public BOTS As New List(Of BVeh)
    Public MAX_DRIVERS As Integer = 10
    ''' <summary>
    ''' AI bots' playback speed in percent, before the bot's multiplier: the normal one and the one
    ''' used on a braking point.
    ''' </summary>
    Public RRR_SPEED_FIX As Single = 100
    Public RRR_BREAK_FIX As Single = 60
    Public EDIT_CHECKPOINT As MissionCheckpoint
    Public CHECKPOINTS As New List(Of MissionCheckpoint)

    ''' <summary>
    ''' Console "fov min max startSpeed rate" hands the in-car field of view to the script with
    ''' these values; "fov" alone gives it back to the game.
    ''' </summary>
    Public Sub fov(ByVal e As ParameterCollection)
        If e.Count < 4 Then
            Functions.SetFOVChannelScript(0)
            Game.Console.Print("FOV back to game. Use: fov min max startSpeed rate")
            Exit Sub
        End If
        For i As Integer = 0 To 3
            If Not IsNumeric(e(i)) Then Exit Sub
        Next
        Functions.SetFOVChannelScript(1)
        Functions.SetCarFOVMin(Single.Parse(e(0)))
        Functions.SetCarFOVMax(Single.Parse(e(1)))
        Functions.SetCarFOVStartSpeed(Single.Parse(e(2)))
        Functions.SetCarFOVRate(Single.Parse(e(3)))
        Game.Console.Print("FOV min " & e(0) & " max " & e(1) & " start speed " & e(2) & " rate " & e(3))
    End Sub

    ''' <summary>
    ''' Console "filter text": the Files menu lists only recordings whose name contains the text.
    ''' </summary>
    Public Sub search(ByVal e As ParameterCollection)
        GTAMenu.FILES_SCAN_SEARCH_STRING = ""
        If e.Count > 0 Then GTAMenu.FILES_SCAN_SEARCH_STRING = e(0)
        RRR_FileData.scanFolderOnce()
    End Sub

    ''' <summary>
    ''' Console "file id", the same as typing the id after numpad * and pressing Enter.
    ''' </summary>
    Public Sub setFileName(ByVal e As ParameterCollection)
        If e.Count = 0 Then Exit Sub
        search(e)
        PATH_FILE(RRR_SLOT) = e(0)
        Game.Console.Print("Updated filename to: " & e(0))
        DrawHUD.showInfo("File updated to ~y~" & e(0), False, 5000)
    End Sub

    Public Sub setNumberOfBots(ByVal e As ParameterCollection)
        If e.Count = 0 OrElse Not IsNumeric(e(0)) Then Exit Sub
        If BOTS.Count = 0 Then BOTS.Add(New BVeh)
        BOTS(0).setNumberOfBots(Integer.Parse(e(0)))
    End Sub

    ''' <summary>
    ''' After a recording is loaded from the Files menu, bot 0 takes the points of its exported
    ''' text file (the one exportRecord writes for the same id).
    ''' </summary>
    Public Sub import()
        BOTS(0).importRecord("\scripts\" & BOTS(0).PATH_DIR & PATH_FILE(RRR_SLOT) & ".txt")
    End Sub

    ''' <summary>
    ''' Each tick: bot 0 records the player's drive while REC is set.
    ''' </summary>
    Public Sub watchBot()
        If BOTS.Count = 0 Then Exit Sub
        If BOTS(0).REC Then BOTS(0).recordPath()
    End Sub

End Module
