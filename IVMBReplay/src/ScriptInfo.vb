' Shows help tips from a binary data file after the player has been idle for a while. The
' constructor loads the tips and binds an "info" console command that can jump to a given tip.
' Each tick, mouse and key input refresh `LAST_TIME_USER_INPUT`. Once no input has arrived for
' `HINT_TIME`, `showNextTip` shows one tip per `HINT_TIME` through `showInfo`, and after the last
' tip it resets the index and reloads the file.
Imports GTA
Imports GTA.Native

Public Class ScriptInfo
    Inherits Script
    Public Shared CURRENT_HELP, HELP_LAST_TIME As Integer
    Public Shared IS_HELP_LOADED As Boolean = False
    Public Shared RELOAD_COUNT As Integer
    Public HINT_TIME As Integer = 10000
    Public SHOW_INFO_TIPS As Boolean = True
    Public LAST_TIME_USER_INPUT As Integer = 0
    Private Shared helpStrings() As WPL_Dictionary.Item
    Private Shared helpSections() As WPL_Dictionary.InfoSection

    Public Sub New()

        init()
        BindConsoleCommand("info", AddressOf showHelpMessage)
        [Function].Call("ALLOW_THIS_SCRIPT_TO_BE_PAUSED", False)

    End Sub

    Public Sub showHelpMessage(args As ParameterCollection)
        If args.Count = 1 Then
            Dim n As Integer
            If Integer.TryParse(args(0), n) Then
                ' The index must be between 0 and Length - 1 of a loaded tips file. Zeroing both
                ' timers makes the chosen tip due on the next idle tick.
                If IS_HELP_LOADED AndAlso n < helpStrings.Length And n >= 0 Then
                    CURRENT_HELP = n
                    HELP_LAST_TIME = 0
                    LAST_TIME_USER_INPUT = 0
                End If
            End If
        Else
            ' Any argument count other than one prints the current index. A single argument that
            ' is not a number does nothing.
            Game.Console.Print("Current info id is : " & CURRENT_HELP)
        End If
    End Sub

    Public Shared Sub init(Optional hfile As String = "replay_helper")
        ' Tips stay off until the load produces a non-null `helpStrings`, which then sets
        ' `IS_HELP_LOADED` through `replaceKeyNamesWithKeyCodes`.
        IS_HELP_LOADED = False
        CURRENT_HELP = 0
        HELP_LAST_TIME = 0

        WPL_Dictionary.readBinary(Game.InstallFolder & "\scripts\" & hfile & ".dat", -1, helpStrings, helpSections)
        If helpStrings IsNot Nothing Then
            replaceKeyNamesWithKeyCodes()
        Else
            IS_HELP_LOADED = False
        End If
        RELOAD_COUNT = 0
    End Sub

    Public Shared Sub replaceKeyNamesWithKeyCodes()
        ' The only effect is to mark the tips as loaded.
        IS_HELP_LOADED = True
    End Sub


    Public Sub showNextTip()
        If SHOW_INFO_TIPS = False Then Exit Sub
        If HIDE_GAME_HUD Then Exit Sub
        If FILE_EDITING_ON Then Exit Sub
        If Not IS_HELP_LOADED Then Exit Sub

        If HELP_LAST_TIME < getTimerA() Then
            ' When the index passes the last tip, no tip is shown this call; the index is reset
            ' and the file is reloaded just below.
            If CURRENT_HELP < helpStrings.Length Then
                HELP_LAST_TIME = getTimerA() + HINT_TIME
                ' The message gets a delay 500 shorter than the tip interval, for example 9500
                ' with the default 10000.
                showInfo(WPL_Dictionary.BytesToString(helpStrings(CURRENT_HELP).Name), False, HINT_TIME - 500)
                CURRENT_HELP += 1
            Else
                RELOAD_COUNT = 1
                CURRENT_HELP = 0
            End If
        End If
        If RELOAD_COUNT = 1 Then
            RELOAD_COUNT = 0
            init()
        End If
    End Sub

    Private Sub ScriptInfo_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.Key = Windows.Forms.Keys.Return Then
            ' Return does not refresh the idle time, so the next tip appears at once if the player
            ' is already idle. Page Down reloads the tips from the start.
            HELP_LAST_TIME = 0
        ElseIf e.Key = Windows.Forms.Keys.Next Then
            init()
        Else
            LAST_TIME_USER_INPUT = getTimerA()
        End If
    End Sub

    Private Sub ScriptInfo_Tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        If Game.Mouse.isButtonDown(Windows.Forms.MouseButtons.Left) Or Game.Mouse.isButtonDown(Windows.Forms.MouseButtons.Right) Or Game.Mouse.isButtonDown(Windows.Forms.MouseButtons.Middle) Then LAST_TIME_USER_INPUT = getTimerA()
        If Game.Mouse.Movement.X <> 0 Or Game.Mouse.Movement.Y <> 0 Then LAST_TIME_USER_INPUT = getTimerA()
        ' For example, with `HINT_TIME` at 10000 and the last input at 50000, tips start once
        ' `getTimerA` exceeds 60000.
        If LAST_TIME_USER_INPUT < getTimerA() - HINT_TIME Then
            showNextTip()
        End If
    End Sub

End Class
