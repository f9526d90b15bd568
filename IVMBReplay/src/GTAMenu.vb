Imports System.Drawing
Imports GTA
Imports GTA.Native

''' <summary>
''' The menu state shared by the menu Subs, and its drawing. KEY_MENU_OPEN (BotDriver) shows and
''' hides the menu, = and - (RecToMemory) step through the groups, and each group's Sub reads the
''' wheel and clicks and fills MENU_ITEMS.
''' </summary>
Public Module GTAMenu

    ''' <summary>
    ''' The order is the order = and - step in. Help files are found by these names.
    ''' </summary>
    Public Enum MENU_GROUP_NAMES
        Main
        SlotsExtended
        Slots
        Files
        RecMenu
        Settings
        PlaybackEdit
        PlayBackSettings
        Extras
        TimecycleEditor
        Timecycle
        ScoresMenu
        Scores
        ScoresCurrentRace
        Thoughts
        Models
        Handling
    End Enum

    Public MENU_GROUP_ID As MENU_GROUP_NAMES = MENU_GROUP_NAMES.Main
    Public GTA_MENU_ITEM, MENU_CURRENT_TOTAL_ITEMS, LONG_TEXT_DELAY, dblClickCheck As Integer
    ''' <summary>
    ''' The eight visible rows; "##" marks an unused row, which is not drawn.
    ''' </summary>
    Public MENU_ITEMS() As String = {"##", "##", "##", "##", "##", "##", "##", "##"}
    Public MENU_CHECKED(7) As Boolean
    Public isWheel, ismouseDOwn, isDoubleClick, DISPLAY_OPTIONS, SHOW_LONG_TEXT, LONG_BACK As Boolean
    Public MENU_SLOT_INJECTING As String = ""
    Public FILES_SCANNED_FOR_LOADING() As String
    Public FILES_SCAN_SEARCH_STRING As String = ""
    ' Set by INIFile.loadAll from the GUI section.
    Public MENU_RECT As Boolean = True
    Public TEXT_COLOR_DAY As Color = Color.White
    Public SEL_TEXT_COLOR As Color = Color.Black
    Public RECT_COLOR As Color = Color.FromArgb(200, 20, 20, 20)
    Public SEL_RECT_COLOR As Color = Color.Beige

    Public Sub clearMenu()
        For i = 0 To MENU_ITEMS.Length - 1
            MENU_ITEMS(i) = "##"
            MENU_CHECKED(i) = False
        Next
        GTA_MENU_ITEM = 0
        MENU_OFFSET = 0
    End Sub

    ''' <summary>
    ''' byKey comes from = and -: the group then wraps around the ends of MENU_GROUP_NAMES, and the
    ''' list that a menu row fills before opening the group is filled here.
    ''' </summary>
    Public Sub gotoMenu(group As MENU_GROUP_NAMES, byKey As Boolean)
        clearMenu()
        If Not byKey Then MENU_GROUP_ID = group : Exit Sub
        Dim n As Integer = [Enum].GetValues(GetType(MENU_GROUP_NAMES)).Length
        MENU_GROUP_ID = (group + n) Mod n
        Select Case MENU_GROUP_ID
            Case MENU_GROUP_NAMES.Files : RRR_FileData.scanFolderOnce()
            Case MENU_GROUP_NAMES.Timecycle : unsafeTimecycLookup()
            Case MENU_GROUP_NAMES.TimecycleEditor : SELECTED_STRUCT_EDIT = 0 : loadStruct("timecyc")
            Case MENU_GROUP_NAMES.Models : loadModels()
        End Select
    End Sub

    ''' <summary>
    ''' Each frame while the menu is shown: the current group's Sub handles input and fills the
    ''' rows, then the title and rows are drawn. Subs that name themselves override the title.
    ''' </summary>
    Public Sub drawSimpleMenuSystemFull()
        If Not DISPLAY_OPTIONS Then Exit Sub
        Dim group As MENU_GROUP_NAMES = MENU_GROUP_ID
        Select Case MENU_GROUP_ID
            Case MENU_GROUP_NAMES.Main : MENU_NAME = "Main Menu" : mainMenuNew()
            Case MENU_GROUP_NAMES.SlotsExtended : drawSlotsMenuExtended()
            Case MENU_GROUP_NAMES.Slots : showSlots()
            Case MENU_GROUP_NAMES.Files : MENU_NAME = "Files" : showFiles()
            Case MENU_GROUP_NAMES.RecMenu : MENU_NAME = "Recording" : drawRecMenu()
            Case MENU_GROUP_NAMES.Settings : MENU_NAME = "Settings" : drawSettingsMenu()
            Case MENU_GROUP_NAMES.PlaybackEdit : MENU_NAME = "AI playback" : drawPlaybackSettingsMenu()
            Case MENU_GROUP_NAMES.PlayBackSettings : MENU_NAME = "Playback settings" : drawPlaybackSettingsMenu()
            Case MENU_GROUP_NAMES.Extras : MENU_NAME = "Extras" : drawExtraMenu()
            Case MENU_GROUP_NAMES.TimecycleEditor : MENU_NAME = "Timecycle editor" : drawTimecycMenu()
            Case MENU_GROUP_NAMES.Timecycle : drawTimecycSelector()
            Case MENU_GROUP_NAMES.ScoresMenu : MENU_NAME = "High scores" : drawHighScoresMenu()
            Case MENU_GROUP_NAMES.Scores : MENU_NAME = "Best times" : showBestTimesExtended()
            Case MENU_GROUP_NAMES.ScoresCurrentRace : MENU_NAME = "Current race" : showBestTimes()
            Case MENU_GROUP_NAMES.Thoughts : MENU_NAME = "AI thoughts" : drawThoughts()
            Case MENU_GROUP_NAMES.Models : MENU_NAME = "Models" : drawModelsMenu()
            Case MENU_GROUP_NAMES.Handling : MENU_NAME = "Handling" : checkHandlingEditor()
        End Select
        ' A click that opened another group was followed by the old group's labels.
        If MENU_GROUP_ID <> group Then clearMenu() : Exit Sub
        MENU_CURRENT_TOTAL_ITEMS = MENU_ITEMS.Count(Function(s) s <> "##")

        drawRow(MENU_NAME, 0.2F, TEXT_COLOR_DAY, RECT_COLOR)
        For i = 0 To MENU_ITEMS.Length - 1
            If MENU_ITEMS(i) <> "##" Then
                Dim t As String = MENU_ITEMS(i)
                If MENU_CHECKED(i) Then t &= " ~g~[x]"
                If i = GTA_MENU_ITEM Then
                    drawRow(t, 0.25F + i * 0.035F, SEL_TEXT_COLOR, SEL_RECT_COLOR)
                Else
                    drawRow(t, 0.25F + i * 0.035F, TEXT_COLOR_DAY, RECT_COLOR)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' One row per bot in REC_CAR2 with its name and current thought; a click selects the bot
    ''' (CURRENT_BOT, as , and . do) and its row is ticked.
    ''' </summary>
    Public Sub drawThoughts()
        If Game.Mouse.isButtonDown(Windows.Forms.MouseButtons.Left) Then
            If Not ismouseDOwn And GTA_MENU_ITEM < MENU_CURRENT_TOTAL_ITEMS Then
                CURRENT_BOT = GTA_MENU_ITEM
                showInfo("Selected bot " & CURRENT_BOT, False, 5000)
            End If
            ismouseDOwn = True
        Else
            If getMouseWheel() < 0 And GTA_MENU_ITEM > 0 Then GTA_MENU_ITEM -= 1
            If getMouseWheel() > 0 And GTA_MENU_ITEM + 1 < MENU_CURRENT_TOTAL_ITEMS Then GTA_MENU_ITEM += 1
            ismouseDOwn = False
        End If

        For i = 0 To MENU_ITEMS.Length - 1
            If i < REC_CAR2.Count And i < BOT_NAMES.Count And i < BOT_CURRENT_THOUGHTS.Count Then
                MENU_ITEMS(i) = If(BOT_NAMES(i) = "", "Bot: " & i, BOT_NAMES(i)) & " ~y~" & BOT_CURRENT_THOUGHTS(i).mindset.ToString() & " " & BOT_CURRENT_THOUGHTS(i).mindval
            Else
                MENU_ITEMS(i) = "##"
            End If
            MENU_CHECKED(i) = (i = CURRENT_BOT)
        Next
    End Sub

    ''' <summary>
    ''' Draws the hint that DrawHUD.showInfo sets for HINT_DELAY ms, then fades it out over about
    ''' 17 frames. DISPLAY_HINTS off hides every hint.
    ''' </summary>
    Public Sub drawSimpleHint()
        If SHOW_NEW_HINT Then
            SHOW_NEW_HINT = False
            L_TIME_INFO = getTimerA() + HINT_DELAY
            FADE_TIMER = 255
        End If
        If Not DISPLAY_HINTS Or IS_DRAW_COMPLETE Then Exit Sub
        If L_TIME_INFO < getTimerA() Then DECAY = True
        If DECAY Then FADE_TIMER -= 15
        If FADE_TIMER <= 0 Then IS_DRAW_COMPLETE = True : Exit Sub

        With HUD
            .Text = TXT_DISCLAIMER
            .LineCount = .Text.Split(New String() {"~n~"}, StringSplitOptions.None).Length
            .ForeColor = Color.FromArgb(FADE_TIMER, TEXT_COLOR_DAY)
            .BackColor = Color.FromArgb(FADE_TIMER * RECT_COLOR.A \ 255, RECT_COLOR)
            .PositionX = Game.Resolution.Width / 2
            .PositionY = Game.Resolution.Height * 0.8
            .TextScaleWidth = 0.3
            .TextScaleHeight = 0.35
            .CentreText = True
            .Background = MENU_RECT
            .DrawText()
        End With
    End Sub

    ''' <summary>
    ''' Draws TXT_DISPLAIMER_LINES (help, readme, score details) until LONG_TEXT_DELAY passes, on a
    ''' background when LONG_BACK is set.
    ''' </summary>
    Public Sub displayVeryLongText()
        If Not SHOW_LONG_TEXT Then Exit Sub
        If LONG_TEXT_DELAY < getTimerA() Then SHOW_LONG_TEXT = False : Exit Sub
        If LONG_BACK Then [Function].Call("DRAW_RECT", 0.5F, 0.5F, 0.8F, 0.9F, CInt(RECT_COLOR.R), CInt(RECT_COLOR.G), CInt(RECT_COLOR.B), CInt(RECT_COLOR.A))
        Dim y As Single = 0.08F
        For Each line As String In TXT_DISPLAIMER_LINES
            drawText(line, 0.12F, y, TEXT_COLOR_DAY)
            y += 0.03F
        Next
    End Sub

    Private Sub drawRow(text As String, y As Single, textColor As Color, rectColor As Color)
        If MENU_RECT Then [Function].Call("DRAW_RECT", 0.175F, y + 0.015F, 0.25F, 0.033F, CInt(rectColor.R), CInt(rectColor.G), CInt(rectColor.B), CInt(rectColor.A))
        drawText(text, 0.055F, y, textColor)
    End Sub

    Private Sub drawText(text As String, x As Single, y As Single, c As Color)
        [Function].Call("SET_TEXT_FONT", 0)
        [Function].Call("SET_TEXT_SCALE", 0.3F, 0.35F)
        [Function].Call("SET_TEXT_COLOUR", CInt(c.R), CInt(c.G), CInt(c.B), CInt(c.A))
        [Function].Call("DISPLAY_TEXT_WITH_LITERAL_STRING", x, y, "STRING", text)
    End Sub

End Module
