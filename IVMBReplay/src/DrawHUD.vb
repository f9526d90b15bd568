' Builds and draws the on-screen menu and the status box from game text and rectangle natives. The
' init*Menu routines fill the shared `menu` list and reset the highlight. Each frame, `drawHud`
' calls `drawMenu` and then styles and draws `HUD2`. `DrawString` holds one text item's layout and
' colours. Its `DrawText` sends those settings to the game before it measures, backs and prints
' the string, and its shared helpers convert between pixels and fractions of the screen.
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports GTA
Imports GTA.Native

Module DrawHUD
    ''' <summary>
    ''' Holds the items of whichever menu was built last; `drawMenu` highlights the entry whose
    ''' position equals `MENU_ID`.
    ''' </summary>
    Public menu As New Collection(Of DrawString)
    Public MENU_ID, L_TIME_INFO As Integer
    Public MENU_ON, DECAY, IS_DRAW_COMPLETE, SHOW_NEW_HINT As Boolean
    Public FADE_TIMER As Integer '* FADE TIMER FOR CONTROL SCHEMES
    Public Sub initStartMenu()
        ' Every menu builder clears the list and sets `MENU_ID` to 0, so a new menu starts with
        ' its first entry highlighted.
        menu.Clear()
        MENU_ID = 0
        addMenuItem("IMPORT")
        addMenuItem("PLAY WITH AI")
        addMenuItem("PLAY DEFAULT")
        addMenuItem("PLAY LOOPED")
        addMenuItem("TELEPORT")
        addMenuItem("DRAW TRACK")
        addMenuItem("UNLOAD")
        addMenuItem(" - ")
    End Sub
    Public Sub initSettingsMenu()
        menu.Clear()
        MENU_ID = 0
        addMenuItem("SPEED")
        addMenuItem("BREAK")
        addMenuItem("BOTS")
    End Sub
    Public Sub initDataMenu()
        menu.Clear()
        MENU_ID = 0
        ' Unlike the other menus, this one holds a single item with empty text.
        debugThis("TYPE A NUMBER", "")
        addMenuItem("")
    End Sub
    Public Sub initEditMenu()
        menu.Clear()
        MENU_ID = 0
        addMenuItem("PLAY")
        addMenuItem("INSERT")
        addMenuItem("REMOVE")
        addMenuItem("BREAK")
        addMenuItem("SPEED")
        addMenuItem("WARP")
    End Sub
    ''' <summary>
    ''' Only the text is set here; `drawMenu` assigns colours, size and position each time it draws.
    ''' </summary>
    Public Sub addMenuItem(str As String)
        Dim item As New DrawString
        item.Text = str
        menu.Add(item)
    End Sub
    ''' <summary>
    ''' Stores the message in `TXT_DISCLAIMER` and resets the flags for a new hint; `Delay` is not
    ''' read here.
    ''' </summary>
    Public Sub showInfo(info As String, Optional noSound As Boolean = False, Optional Delay As Integer = 5000)
        SHOW_NEW_HINT = True
        TXT_DISCLAIMER = info
        IS_DRAW_COMPLETE = False
        DECAY = False
        If noSound Then Exit Sub
    End Sub
    ''' <summary>
    ''' An empty `sound` plays the headlamp switch sound, and the default index is 0. The sound
    ''' comes from the player's vehicle when seated, otherwise as a frontend sound.
    ''' </summary>
    Public Sub playSound(Optional sound As String = "", Optional SoundIndex As Integer = -1)
        If SoundIndex = -1 Then
            SoundIndex = 0
        End If
        If SoundIndex = -1 Then Exit Sub
        If sound = "" Then
            If Game.LocalPlayer.Character.isSittingInVehicle Then
                [Function].Call("PLAY_SOUND_FROM_VEHICLE", SoundIndex, "HEADLAMP_SWITCH_OFF_END_WRAPPER", Game.LocalPlayer.Character.CurrentVehicle)
            Else
                [Function].Call("PLAY_SOUND_FRONTEND", SoundIndex, "HEADLAMP_SWITCH_OFF_END_WRAPPER")
            End If
        Else
            If Game.LocalPlayer.Character.isSittingInVehicle Then
                [Function].Call("PLAY_SOUND_FROM_VEHICLE", SoundIndex, sound, Game.LocalPlayer.Character.CurrentVehicle)
            Else
                [Function].Call("PLAY_SOUND_FRONTEND", SoundIndex, sound)
            End If
        End If
        ' Sets the sound's "Control" variable to 0.3 on the same index that was just played.
        [Function].Call("SET_VARIABLE_ON_SOUND", SoundIndex, "Control", 0.3)
    End Sub
    Public Sub drawHud()
        Dim textScale As Vector2 = DrawString.ScreenPositionToScreenPercent(Game.Resolution.Width / 2, Game.Resolution.Height / 1.3)

        ' The menu is drawn before the `BOTS` check below, so it still appears when no bots exist.
        drawMenu()

        HUD2.BackColor = Color.FromArgb(200, 20, 20, 20)
        HUD2.ForeColor = Color.White
        HUD2.PositionY = 175
        ' Horizontally centred, for example 960 on a 1920-pixel-wide screen.
        HUD2.PositionX = Game.Resolution.Width / 2
        HUD2.Background = True
        HUD2.SetEdge = True
        HUD2.CentreText = False
        With HUD2
            .Rectangle = New Rectangle(0, 0, 240, 50)
            textScale = DrawString.ScreenPositionToScreenPercent(Game.Resolution.Width / 5, Game.Resolution.Height / 4)
            .TextScaleHeight = textScale.Y
            .TextScaleWidth = textScale.X
            .Font = 0
            If HUD2.Text = "" Then HUD2.Text = " "

            HUD2.Text = SCRIPT_NAME

            ' With no bots, the status box is styled but never drawn.
            If BOTS.Count = 0 Then Exit Sub

            ' A red box marks that the first bot has `REC` set; otherwise it stays dark grey.
            If BOTS(0).REC Then
                HUD2.BackColor = Color.FromArgb(200, 200, 20, 20)
            Else
                HUD2.BackColor = Color.FromArgb(200, 20, 20, 20)
            End If

            If DISPLAY_GUI Then
                HUD2.DrawText()
            End If
        End With
    End Sub

    Public Sub drawMenu()
        If Not MENU_ON Then Exit Sub
        Dim i As Integer = 0
        Dim textScale As Vector2
        For Each Str As DrawString In menu
            ' `i` is the item's index before the increment below, so the highlight matches
            ' `MENU_ID` counted from 0.
            If i = MENU_ID Then
                Str.BackColor = Color.Beige
                Str.ForeColor = Color.FromArgb(200, 0, 0, 0)
            Else
                Str.ForeColor = Color.White
                Str.BackColor = Color.FromArgb(200, 0, 0, 0)
            End If
            i += 1
            Str.PositionX = Game.Resolution.Width - (Game.Resolution.Width / 2)
            Str.Background = True

            With Str
                .Rectangle = New Rectangle(0, 0, 240, 50)
                Str.SetEdge = False
                Str.CentreText = False
                ' The result is nearly independent of resolution, about 0.333 by 0.4, and is
                ' halved to roughly 0.167 by 0.2.
                textScale = DrawString.ScreenPositionToScreenPercent(Game.Resolution.Width / 3, Game.Resolution.Height / 2.5)
                Str.TextScaleHeight = textScale.Y / 2
                Str.TextScaleWidth = textScale.X / 2
                Str.Font = 0
                ' `i` has already been incremented, so item 0 sits at 236 and item 2 at 180 + 56 ×
                ' 3 = 348.
                Str.PositionY = 180 + (56 * i)
                Str.DrawText()
            End With
        Next
    End Sub
End Module

Public Class DrawString

    ''' <summary>
    ''' Converts a screen percentage to a screen size.
    ''' </summary>
    Public Shared Function ScreenPercentToScreen(ByVal X As Single, ByVal Y As Single) As Size
        Dim screenX As Single = CSng(Game.Resolution.Width / 100)
        Dim screenY As Single = CSng(Game.Resolution.Height / 100)
        Return New Size With {.Width = CInt(X * screenX * 100), .Height = CInt(Y * screenY * 100)}
    End Function

    ''' <summary>
    ''' Converts a screen position to a screen percentage position.
    ''' </summary>
    Public Shared Function ScreenPositionToScreenPercent(ByVal X As Integer, ByVal Y As Integer) As Vector2
        Dim screenX As Single = CSng(Game.Resolution.Width / 100)
        Dim screenY As Single = CSng(Game.Resolution.Height / 100)
        Return New Vector2 With {.X = CSng(X / screenX / 100), .Y = CSng(Y / screenY / 100)}
    End Function

    Public Sub Clear()
        ' `EdgeColor`, `NEXT_GXT_ENTRY` and `IS_GXT` are left untouched. `Shadow` becomes 0, which
        ' is `Down`, not `None`.
        Rectangle = Nothing
        BackColor = Nothing
        Duration = 0
        Text = Nothing
        ForeColor = Nothing
        Font = Nothing
        CentreText = False
        TextWrapHeight = Nothing
        TextWrapWidth = Nothing
        TextScaleHeight = Nothing
        TextScaleWidth = Nothing
        Shadow = Nothing
        PositionX = Nothing
        PositionY = Nothing
        Background = Nothing
        WrapText = Nothing
        SetEdge = Nothing
        LineCount = Nothing
    End Sub

    Public Rectangle As RectangleF
    Public BackColor As Color
    Public Duration As Integer
    Public Text As String
    Public ForeColor As Color
    Public Font As Integer
    Public EdgeColor As Color
    Public CentreText As Boolean
    Public TextWrapWidth As Single
    Public TextWrapHeight As Single
    Public TextScaleWidth As Single
    Public TextScaleHeight As Single
    ''' <summary>
    ''' A new instance defaults to 0 (`Down`), so the drop shadow is drawn unless this is set to
    ''' `None` (-1).
    ''' </summary>
    Public Shadow As HintShadowType
    Public PositionX As Integer
    Public PositionY As Integer
    Public Background As Boolean
    Public WrapText As Boolean
    Public SetEdge As Boolean
    ''' <summary>
    ''' Only the auto-sized background uses this to set its height, so 0 gives a zero-height box.
    ''' </summary>
    Public LineCount As Integer
    Public NEXT_GXT_ENTRY As String
    Public IS_GXT As Boolean


    Public Sub DrawText()

        ' "STRING" makes the display and width natives treat `Text` as a literal string instead of
        ' a text-table key.
        If Not IS_GXT Then
            NEXT_GXT_ENTRY = "STRING"
        End If

        Dim width As Single
        Dim pos As PointF
        pos = New PointF(PositionX, PositionY)
        Dim relativePosition As Vector2 = DrawString.ScreenPositionToScreenPercent(pos.X, pos.Y)
        ' These SET_TEXT calls configure the next text the game measures or displays, so they must
        ' come before the width query and the display call.
        [Function].Call("SET_TEXT_FONT", Font)
        [Function].Call("SET_TEXT_CENTRE", CentreText)
        If Shadow = HintShadowType.None Then
            [Function].Call("SET_TEXT_DROPSHADOW", 0, 0, 0, 0, 255)
        Else
            [Function].Call("SET_TEXT_DROPSHADOW", 1, 1, 1, 1, 50)
        End If
        [Function].Call("SET_TEXT_SCALE", TextScaleWidth, TextScaleHeight)
        If WrapText Then
            [Function].Call("SET_TEXT_WRAP", TextWrapWidth, TextWrapHeight)
        End If
        [Function].Call("SET_TEXT_COLOUR", CInt(ForeColor.R), CInt(ForeColor.G), CInt(ForeColor.B), CInt(ForeColor.A), 100)
        [Function].Call("SET_TEXT_JUSTIFY", 2)
        If SetEdge Then
            [Function].Call("SET_TEXT_EDGE", 1, CInt(EdgeColor.R), CInt(EdgeColor.G), CInt(EdgeColor.B), CInt(EdgeColor.A))
        Else
            [Function].Call("SET_TEXT_EDGE", 0, 0, 0, 0, CInt(EdgeColor.A))
        End If
        ' The measured width sizes the auto background and, for non-centred text, shifts the start
        ' left by half, which puts the string's middle at `PositionX`.
        width = [Function].Call(Of Single)("GET_STRING_WIDTH_WITH_STRING", NEXT_GXT_ENTRY, Text)

        '* BACkGROUND BECAUSE SCALING AND SHIT
        If Background Then
            Dim p As Vector2 = DrawString.ScreenPositionToScreenPercent(PositionX, PositionY)
            ' Counts the "~"-separated parts plus one: "Hello" gives 2, and "~r~Hi" gives 4. This
            ' pushes the box lower for text with colour tags.
            Dim l As Integer = Text.Split("~"c).Count + 1
            If Rectangle.Width > 0 Then
                ' A fixed rectangle is scaled by 1/1000, so the 240×50 used by the menu and the
                ' status box becomes 0.24 by 0.05 of the screen.
                [Function].Call("DRAW_RECT", p.X, p.Y + (TextScaleHeight / 75 * l), Rectangle.Width / 1000, Rectangle.Height / 1000, CInt(BackColor.R), CInt(BackColor.G), CInt(BackColor.B), CInt(BackColor.A))
            Else
                ' Auto-sizes the box to the measured width plus 2% plus 0.05. The height and
                ' vertical offset grow with `LineCount`.
                [Function].Call("DRAW_RECT", p.X, p.Y + (TextScaleHeight / 100 * l) + ((-1 + (LineCount)) * ((TextScaleHeight / 100) * l) / 2), width + ((width / 100) * 2) + (0.05), (TextScaleHeight / 6) * LineCount, CInt(BackColor.R), CInt(BackColor.G), CInt(BackColor.B), CInt(BackColor.A))
            End If
        End If
        If CentreText Then
            [Function].Call("DISPLAY_TEXT_WITH_LITERAL_STRING", relativePosition.X, relativePosition.Y, NEXT_GXT_ENTRY, Text)
        Else
            [Function].Call("DISPLAY_TEXT_WITH_LITERAL_STRING", relativePosition.X - (width / 2), relativePosition.Y, NEXT_GXT_ENTRY, Text)
        End If
        pos = Nothing
        relativePosition = Nothing
    End Sub
    Enum HintShadowType
        ''' <summary>
        ''' Set to -1 so that the default 0 does not mean no shadow.
        ''' </summary>
        None = -1
        Down
        Up
        Left
        Right
    End Enum
End Class
