' Drives the in-game replay tools for car recordings. Each tick it labels the selected bot, runs
' the free camera's edit and pick modes, refreshes the bot lists on a timer and shows the player's
' race place, while key presses and console commands start, stop, skip, save and clear recordings
' in the active slot. Most state lives in shared fields of other modules (RRR_Common, RRRBot,
' RRR_Cam, GTAMenu, InterCom), so Tick, KeyDown and PerFrameDrawing pass data to each other
' through them; for example, drawBot fills the XY_* fields that the drawing handler reads later.
' RRR_Common.RRR_SLOT picks the recording slot for most actions. Several methods read or write the
' game's recording pool at getBase2() + CarrecInOut.PoolPtr, where each slot takes a 16-byte entry
' (data pointer at +4, byte size at +8, status at +12) and each record is 32 bytes, so the
' constructor has to set PoolPtr first.
Imports System.IO

Imports GTA

Imports Keys = System.Windows.Forms.Keys
Imports MouseButtons = System.Windows.Forms.MouseButtons

''' <summary>
''' Inherits Script, so the constructor runs once at load and the Handles clauses attach Tick,
''' KeyDown, PerFrameDrawing and ConsoleCommand to the host's events.
''' </summary>
Public Class RecToMemory
    Inherits Script
    ''' <summary>
    ''' Edge latches for gtTimer_Tick. Each is set on the first tick a key is seen held, so holding
    ''' Add or Subtract moves C_REC only once, and both are released on the first tick neither key
    ''' is down.
    ''' </summary>
    Public UP_KEY As Boolean = False
    Public DN_KEY As Boolean = False

    Public SHOOT_TIMER As Int32 = 0
    Dim updaterTick As Int32 = 0
    'Replay Recording Script 3.0
    Shared C_REC_TIME As Int32 = 0
    ''' <summary>
    ''' Index into CarrecInOut.record that gtTimer_Tick steps with Add and Subtract and passes to
    ''' nextRRR. It is kept within 0 to record.Count-1 and reset to 0 once the list is no longer
    ''' longer than it.
    ''' </summary>
    Public Shared C_REC As Int32 = 0
    ''' <summary>
    ''' Gate for gtTimer_Tick; it starts True, so the counter runs from load even before StartTimer
    ''' is called.
    ''' </summary>
    Public Shared C_REC_START As Boolean = True
    ''' <summary>
    ''' Restarts the elapsed counter from zero and reopens the gate; C_REC keeps its value.
    ''' </summary>
    Public Shared Sub StartTimer()
        Game.Console.Print("Arraying")
        C_REC_TIME = 0
        C_REC_START = True


    End Sub
    Dim WEB_CAM_NEAR_DOR As Single = 0.1F

    ''' <summary>
    ''' Each call adds 50 to C_REC_TIME. The index only reaches CarrecInOut.nextRRR on a tick where
    ''' neither Add nor Subtract is held, so a press changes the index and the new value is used on
    ''' the next free tick. Example: with 3 records and C_REC at 2, pressing Add makes 3, which the
    ''' clamp turns back to 2.
    ''' </summary>
    Private Sub gtTimer_Tick()
        If (Not C_REC_START) Then Exit Sub
        C_REC_TIME += 50
        If (CarrecInOut.record.Count > C_REC) Then
            If Game.isKeyPressed(Keys.Add) Then
                If UP_KEY = False Then
                    C_REC += 1
                    If (C_REC >= CarrecInOut.record.Count) Then C_REC = CarrecInOut.record.Count - 1
                    DrawHUD.showInfo("upp " & C_REC, False, 5000)
                    UP_KEY = True
                End If
            ElseIf (Game.isKeyPressed(Keys.Subtract)) Then
                If DN_KEY = False Then
                    ' Subtract stops at 0; the HUD still shows the index even when it did not
                    ' change.
                    If C_REC - 1 >= 0 Then C_REC -= 1
                    DrawHUD.showInfo("down " & C_REC, False, 5000)
                    DN_KEY = True
                End If
            Else
                CarrecInOut.nextRRR(C_REC)
                UP_KEY = False
                DN_KEY = False
            End If
        Else
            ' Reached when C_REC is at or past the end of the list, e.g. after records were
            ' removed; 0 is used even if the list is empty.
            C_REC = 0
        End If
    End Sub
    Public isBackDown As Boolean = False
    Dim GAME_PAUSED As Boolean = False
    Dim pre_hooked_off As Int32 = 0
    Dim HOOKED_ADDRESS As Int32 = 0
    ''' <summary>
    ''' Binds the console commands, picks the pool offset for the running game version, then loads
    ''' driver slots, one RRR bot, all INI data and the timecyc struct. 'speed' and 'f' both reach
    ''' setF. On a game version not listed here, PoolPtr keeps the value CarrecInOut gives it, and
    ''' every direct memory access in this class uses that value.
    ''' </summary>
    Public Sub New()
        ' Bot 0 has to exist before the first tick. RecToMemory_Tick, watchEditKeys and the F7 key all
        ' index InterCom.BOTS.Item(0) without a count check.
        InterCom.BOTS.Add(New BVeh)
        BindConsoleCommand("inf", New ConsoleCommandDelegate(AddressOf showInfoEx))

        BindConsoleCommand("tel", New ConsoleCommandDelegate(AddressOf RRR_CreateAndReload.teleportBot))
        BindConsoleCommand("speed", New ConsoleCommandDelegate(AddressOf setF))
        BindConsoleCommand("i", New ConsoleCommandDelegate(AddressOf setI))
        BindConsoleCommand("slot", New ConsoleCommandDelegate(AddressOf setS))
        BindConsoleCommand("load", New ConsoleCommandDelegate(AddressOf RRR_FileData.loadRRRFromFile))
        BindConsoleCommand("dump", New ConsoleCommandDelegate(AddressOf dumpMem))
        BindConsoleCommand("test", New ConsoleCommandDelegate(AddressOf RRR_Checkpoints.checkDangerousCurves))
        BindConsoleCommand("timecyc", New ConsoleCommandDelegate(AddressOf timec))
        BindConsoleCommand("fov", New ConsoleCommandDelegate(AddressOf InterCom.fov))
        BindConsoleCommand("f", New ConsoleCommandDelegate(AddressOf setF))
        BindConsoleCommand("warp", New ConsoleCommandDelegate(AddressOf RRR_Cam.warpCamToNextCurve))
        BindConsoleCommand("filter", New ConsoleCommandDelegate(AddressOf InterCom.search))
        BindConsoleCommand("sset", New ConsoleCommandDelegate(AddressOf sset))
        ' Offset of the recording pool from getBase2(); each supported game build has its own.
        If Game.Version = GameVersion.Version1_0_4_0 Then
            CarrecInOut.PoolPtr = 17103296
        ElseIf Game.Version = GameVersion.Version1_0_6_0 Then
            CarrecInOut.PoolPtr = 18719104
        ElseIf Game.Version = GameVersion.Version1_0_7_0 Then
            CarrecInOut.PoolPtr = 18723168
        ElseIf Game.Version = GameVersion.Version1_1_2_0 Then
            CarrecInOut.PoolPtr = 14389728
        End If
        ' Keeps this script running while the game is paused, which lets the Pause key handler see
        ' the second press that unpauses.
        Native.Function.Call("ALLOW_THIS_SCRIPT_TO_BE_PAUSED", False)
        RRR_FileData.loadDriverSlots()
        RRRBot.addRRR(1)
        INIFile.loadAll("", 1)
        ExtraMenu.loadStruct("timecyc")
        ' Runs the same search as the 'filter' command at startup, with a fixed term.
        InterCom.search(New ParameterCollection({"2300"}))
    End Sub

    ''' <summary>
    ''' Console 'slot': a single numeric argument sets both Common.SearchOffset and RRR_SLOT through
    ''' implicit string conversion. Any other argument count, or a non-numeric argument, is ignored
    ''' without a message. Unlike the Add and Subtract keys, this command does not keep the slot
    ''' within 1 to 50.
    ''' </summary>
    Public Sub setS(ByVal e As ParameterCollection)
        If e.Count = 1 Then
            If (IsNumeric(e(0))) Then
                Common.SearchOffset = e(0)
                Game.Console.Print("Setting slot to " & e(0))
                RRR_Common.RRR_SLOT = e(0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Console 'i': a single numeric argument goes to Common.IntValue; anything else is silently
    ''' ignored.
    ''' </summary>
    Public Sub setI(ByVal e As ParameterCollection)
        If e.Count = 1 Then
            If (IsNumeric(e(0))) Then
                Common.IntValue = e(0)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Console 'speed' and 'f': a single numeric argument becomes Common.FloatValue. The U key uses
    ''' it as the player's playback speed, and sset adds it to every record's float at offset 28.
    ''' </summary>
    Public Sub setF(ByVal e As ParameterCollection)
        If e.Count = 1 Then
            If (IsNumeric(e(0))) Then
                Common.FloatValue = e(0)
                Game.Console.Print("Float :  " & e(0))
                DrawHUD.showInfo("Float: " & e(0), False, 5000)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Console 'timecyc': the first argument names the modifier to apply; with no arguments the
    ''' modifier is cleared, so the same command also resets it.
    ''' </summary>
    Public Sub timec(ByVal e As ParameterCollection)
        If e.Count > 0 Then
            Native.Function.Call("SET_TIMECYCLE_MODIFIER", e.Item(0))
            DrawHUD.showInfo("Setting world timecyc modifier", False, 5000)
        Else
            Native.Function.Call("CLEAR_TIMECYCLE_MODIFIER")
        End If
    End Sub

    Private Sub RecToMemory_ConsoleCommand(ByVal sender As Object, ByVal e As ConsoleEventArgs) Handles Me.ConsoleCommand

    End Sub

    ''' <summary>
    ''' Draws the label prepared by drawBot during Tick; nothing here computes a position, so the
    ''' text appears where drawBot last placed it. All three conditions must hold: a label is
    ''' pending, at least one bot exists, and AI names are switched on.
    ''' </summary>
    Private Sub RecToMemory_PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs) Handles Me.PerFrameDrawing
        If RRR_Common.XY_SHOULD_DRAW And RRRBot.REC_CAR2.Count > 0 And RRR_Common.SHOW_AI_NAMES Then
            e.Graphics.DrawText(RRR_Common.XY_DRAWN_STRING, RRR_Common.XY_DRAWING.X, RRR_Common.XY_DRAWING.Y)
        End If
    End Sub

    ''' <summary>
    ''' Prepares the floating label for RRR_Common.CURRENT_BOT. If the index is out of range or the
    ''' vehicle is gone, the XY_* fields keep their previous values. The screen position is stored
    ''' even when the car is off screen, but XY_SHOULD_DRAW is True only while IS_CAR_ON_SCREEN
    ''' reports the car. An empty name falls back to the index, e.g. bot 2 with no name shows "Bot:
    ''' 2".
    ''' </summary>
    Public Sub drawBot()
        Dim idx = RRR_Common.CURRENT_BOT
        If RRRBot.REC_CAR2.Count > idx Then
            If Game.Exists(RRRBot.REC_CAR2.Item(idx)) Then
                RRR_Common.XY_DRAWING = Common.GetScreenPositionFromWorldCoordinate(RRRBot.REC_CAR2.Item(idx).Position)
                If Native.Function.Call(Of Boolean)("IS_CAR_ON_SCREEN", RRRBot.REC_CAR2.Item(idx)) Then
                    RRR_Common.XY_SHOULD_DRAW = True
                    If RRR_Common.BOT_NAMES(idx) = "" Then
                        RRR_Common.XY_DRAWN_STRING = "Bot: " & idx
                    Else
                        RRR_Common.XY_DRAWN_STRING = RRR_Common.BOT_NAMES(idx)
                    End If
                Else
                    RRR_Common.XY_SHOULD_DRAW = False
                End If
            End If

        End If
    End Sub
    ''' <summary>
    ''' Console 'inf': with exactly one argument, shows it inside a fixed HUD message; any other
    ''' argument count does nothing.
    ''' </summary>
    Public Sub showInfoEx(ByVal e As ParameterCollection)
        If e.Count = 1 Then
            DrawHUD.showInfo("whatt ~" & e(0) & "~greeny meeay", False, 5000)
        End If
    End Sub
    ''' <summary>
    ''' While the right mouse button is held and the options menu is closed, points the active free
    ''' camera at the bot nearest to it and records that bot as the pointed entity. This runs on
    ''' every tick the button is down, so the target follows whichever bot is currently nearest.
    ''' </summary>
    Public Sub selectClosestBot()
        If GTAMenu.DISPLAY_OPTIONS = True Then Return
        If Game.Mouse.isButtonDown(MouseButtons.Right) Then
            If Game.Exists(RRR_Common.WEB_CAM) Then
                ' Bots 1000 or more units away never win. close_id starts at 0, so if no bot is
                ' nearer, or every vehicle is gone, the camera is still pointed at entry 0.
                Dim close_dist As Single = 1000
                Dim close_id As Int32 = 0
                Dim id As Int32 = 0
                If RRR_Common.WEB_CAM.isActive AndAlso RRRBot.REC_CAR2.Count > 0 Then
                    For Each veh As Vehicle In RRRBot.REC_CAR2
                        If Game.Exists(veh) Then
                            If RRR_Common.WEB_CAM.Position.DistanceTo(veh.Position) < close_dist Then
                                close_dist = RRR_Common.WEB_CAM.Position.DistanceTo(veh.Position)
                                close_id = id
                            End If
                        End If

                        ' Counts every entry, missing vehicles included, so id always matches the
                        ' vehicle's position in REC_CAR2.
                        id = id + 1
                    Next
                    RRR_Common.IS_POINTED = True
                    Native.Function.Call("POINT_CAM_AT_VEHICLE", RRR_Common.WEB_CAM, RRRBot.REC_CAR2.Item(close_id))
                    RRR_Cam.CAM_POINTED_ENTITY = RRRBot.REC_CAR2.Item(close_id)


                    RRR_Cam.WEB_CAM_STATE = True
                End If
            End If

        End If


    End Sub
    ''' <summary>
    ''' Called from Tick only while R is held with the free camera active. A left click (first tick
    ''' of a press, latched in GTAMenu.ismouseDOwn) turns bot 0's track drawing on but never off;
    ''' only F7 turns it off. The mouse wheel moves bot 0's current point within REC_POS: scrolling
    ''' down goes forward, scrolling up goes back.
    ''' </summary>
    Public Sub watchEditKeys()
        If Game.Mouse.isButtonDown(MouseButtons.Left) = True Then
            If Not GTAMenu.ismouseDOwn Then
                GTAMenu.ismouseDOwn = True
                InterCom.BOTS.Item(0).DRAW_TRACK = True
            End If
        Else
            GTAMenu.ismouseDOwn = False
        End If
        ' isWheel becomes True after a step and False again on the next tick, so a wheel that
        ' keeps reporting motion steps at most every second tick. Example: with 10 points and
        ' REC_CURRENT(0) at 9, scrolling down is refused because 10 is past the last index, 9.
        If Common.getMouseWheel() < 0 And GTAMenu.isWheel = False Then
            If InterCom.BOTS.Item(0).REC_CURRENT(0) + 1 <= InterCom.BOTS.Item(0).REC_POS.Count - 1 Then
                InterCom.BOTS.Item(0).REC_CURRENT(0) += 1
            End If
            GTAMenu.isWheel = True
        ElseIf Common.getMouseWheel() > 0 And GTAMenu.isWheel = False Then
            If InterCom.BOTS.Item(0).REC_CURRENT(0) - 1 >= 0 Then
                InterCom.BOTS.Item(0).REC_CURRENT(0) += -1
            End If
            GTAMenu.isWheel = True
        Else
            GTAMenu.isWheel = False
        End If

    End Sub
    ''' <summary>
    ''' Order matters here. drawBot has to run before PerFrameDrawing reads its fields, and the R
    ''' edit mode runs before selectClosestBot, so both camera features can act in the same tick.
    ''' </summary>
    Private Sub RecToMemory_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        drawBot()
        RRR_Checkpoints.createProjTex()
        ' Holding R with the free camera active switches editing on every tick. Releasing R, or
        ' having no camera, clears both edit flags. If R is held and the camera exists but is
        ' inactive, the flags are left unchanged.
        If Game.isKeyPressed(Keys.R) And Game.Exists(RRR_Common.WEB_CAM) Then
            If RRR_Common.WEB_CAM.isActive = True Then
                If RRRBot.EDITING_ON = False Then
                    RRRBot.EDITING_ON = True
                End If
                RRR_Cam.editNew()
                watchEditKeys()
            End If
        Else
            RRR_Cam.EDITING_ADD_NEW = False
            RRRBot.EDITING_ON = False
        End If

        selectClosestBot()

        If DrawHUD.MENU_ON = True Then
            readRRR()
        End If

        'reload lists

        If RRR_Common.lastTick < Common.getTimerA() And RRRBot.REC_CAR2.Count > 0 Then
            ' Runs once per RRR_Common.tickCount milliseconds while bots exist, because lastTick
            ' is pushed to the current timer plus tickCount. Example: with tickCount 500 and the
            ' timer at 10000, the next pass comes once the timer exceeds 10500.
            RRRBot.watchBots()
            RRR_Common.lastTick = Common.getTimerA() + RRR_Common.tickCount
            RRRBot.watchBotCollision()
            If InterCom.BOTS.Item(0).REC_POS.Count > 0 Then
                ' Copies bot 0's tracked point into REC_CURRENT(0), which replaces any wheel step
                ' made in watchEditKeys since the last pass.
                InterCom.BOTS.Item(0).REC_CURRENT(0) = RRR_Common.BOT_CURRENT_PT.Item(0)
            End If
            RRR_CreateAndReload.reloadListNow()
        End If
        RRR_Checkpoints.checkCheckPoint()
        If Game.isKeyPressed(Keys.Back) Then
            ' Backspace shows the help file for the slot's recording; when reloadDisclaimer
            ' returns False, the general readme is shown instead.
            If Not RRR_FileData.reloadDisclaimer("help\carrec" & RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT) & ".rrr.txt") Then
                RRR_FileData.reloadDisclaimer("r3play_readme.txt")
            End If

            GTAMenu.SHOW_LONG_TEXT = True
            ' Only the first tick of a press toggles the text. If the text is still inside its 10
            ' s window, LONG_TEXT_DELAY = 1 lets it expire; otherwise it gets 10000 ms from now.
            ' isBackDown stops a held key from toggling on every tick.
            If Not isBackDown Then
                If GTAMenu.LONG_TEXT_DELAY > Common.getTimerA Then
                    GTAMenu.LONG_TEXT_DELAY = 1
                Else
                    GTAMenu.LONG_TEXT_DELAY = Common.getTimerA + 10000
                End If
            End If
            isBackDown = True
        Else
            isBackDown = False
        End If
        GTAMenu.displayVeryLongText()
        RRR_Checkpoints.drawDangerous()
        Dim PLAYER_PLACE As Int32 = 1
        ' Runs about every 900 ms at most: updaterTick is set to now + 1000, and the test passes
        ' once the timer + 100 exceeds it. Example: if it was set at 5000, giving 6000, the next
        ' pass needs a timer above 5900.
        If updaterTick < Common.getTimerA + 100 Then
            RRR_Checkpoints.getPlayersPosInRecord(Game.LocalPlayer.Character.CurrentVehicle, 1)
            ' Turns off the lights of the marker at the player's position index, but only when
            ' that index is inside the marker list.
            If (RRR_Checkpoints.MARKERS.Count > RRR_Common.PLAYERS_POS) Then Native.Function.Call("SET_OBJECT_LIGHTS", RRR_Checkpoints.MARKERS.Item(RRR_Common.PLAYERS_POS), False)
            updaterTick = Common.getTimerA + 1000
            If RRRBot.REC_CAR2.Count > 0 Then
                For idx As Int32 = 0 To RRRBot.REC_CAR2.Count - 1
                    Dim rbot = RRRBot.getBotRecord(idx)
                    ' The place starts at 1, and each bot whose current point is past the player's
                    ' position minus 10 counts as ahead. Example: with the player at 120 and bots
                    ' at 115, 105 and 130, 115 > 110 and 130 > 110, giving "Player is at: 3 of 4";
                    ' the total adds 1 for the player. BOT_CURRENT_PT needs an entry for every bot
                    ' in REC_CAR2.
                    If (RRR_Common.BOT_CURRENT_PT.Item(idx) > RRR_Common.PLAYERS_POS - 10) Then PLAYER_PLACE = PLAYER_PLACE + 1
                Next
            End If

            Game.DisplayText("Player is at: " & PLAYER_PLACE & " of " & RRRBot.REC_CAR2.Count + 1)
        End If
    End Sub

    ''' <summary>
    ''' Console 'dump': writes the active slot's raw records to dump.txt in the game folder,
    ''' replacing any older file. Each 32-byte record gives seventeen lines, each prefixed with the
    ''' record's byte offset: a uint at +0, uint16 values at +4, +6 and +8, signed bytes at +10 to
    ''' +19, and floats at +20, +24 and +28. Nothing is written when the slot's data pointer is 0.
    ''' </summary>
    Public Sub dumpMem(ByVal e As GTA.ParameterCollection)
        Dim c_base As Int32 = MemBiter.Functions.GetInt(RRR_Common.RRR_SLOT * 16 + 4, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr)
        Dim c_size As Int32 = MemBiter.Functions.GetInt(RRR_Common.RRR_SLOT * 16 + 8, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr)
        Game.Console.Print("Trying to dump...")
        If c_base <> 0 Then
            Game.Console.Print("Ready to read...")
            If IO.File.Exists(Game.InstallFolder & "\dump.txt") = True Then IO.File.Delete(Game.InstallFolder & "\dump.txt")
            Dim s As New StreamWriter(Game.InstallFolder & "\dump.txt")
            ' Steps through whole records only: with c_size 96, idx takes 0, 32 and 64; with 100,
            ' a trailing partial record is skipped; a size under 32 writes no records.
            For idx As Int32 = 0 To c_size - 32 Step 32
                s.WriteLine(idx & " : " & MemBiter.Functions.GetUnsignedInt(idx, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetUInt16(idx + 4, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetUInt16(idx + 6, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetUInt16(idx + 8, c_base))

                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 10, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 11, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 12, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 13, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 14, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 15, c_base))

                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 16, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 17, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 18, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetSChar(idx + 19, c_base))


                s.WriteLine(idx & " : " & MemBiter.Functions.GetFloat(idx + 20, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetFloat(idx + 24, c_base))
                s.WriteLine(idx & " : " & MemBiter.Functions.GetFloat(idx + 28, c_base))
            Next
            s.Close()
        End If

    End Sub
    Public Sub updatePointtoCurrentRotation()

    End Sub


    ''' <summary>
    ''' Shown on each tick while the HUD menu is on, but only when the player is in a vehicle and
    ''' PATH_FILE has entries. The item count is bytes divided by 32, and VB's '/' keeps the
    ''' fraction of a partial record, e.g. 6400 bytes shows 200 and 6416 shows 200.5.
    ''' </summary>
    Public Sub readRRR()
        If Player.Character.isSittingInVehicle = False Then Exit Sub
        If RRR_Common.PATH_FILE.Count = 0 Then Exit Sub

        GTA.Game.DisplayText("Memory rec status: " &
                             MemBiter.Functions.GetInt(RRR_Common.RRR_SLOT * 16 + 12, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr) &
                             "" &
                             vbLf _
                             & "Items loaded: " & MemBiter.Functions.GetInt(RRR_Common.RRR_SLOT * 16 + 8, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr) / 32 &
                             "" &
                             vbLf _
                             & "Loaded bytes: " & MemBiter.Functions.GetInt(RRR_Common.RRR_SLOT * 16 + 8, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr) &
                             "" &
                             vbLf _
                             & "Target slot: " & RRR_Common.RRR_SLOT & "" &
                             vbLf _
                             & "PlaybackID: " & RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT))
        If RRRBot.IS_CLEARED = True Then Exit Sub



    End Sub
    ''' <summary>
    ''' Handles each key once per press. The file-ID entry steps run before the Select Case and do
    ''' not end the handler, so digits typed into a name also reach the D1 to D9 cases below, which
    ''' act on playback.
    ''' </summary>
    Private Sub RecToMemory_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        ' Multiply starts a new file ID from an empty name; digits, Backspace and Enter below edit
        ' it until Enter ends the entry.
        If e.Key = Keys.Multiply Then
            RRR_Common.FILE_EDITED_NAME = ""
            RRR_Common.FILE_EDITING_ON = True
            DrawHUD.showInfo("ENTER RRR FILE ID (Number)~n~and press enter", False, 5000)
        End If
        If e.Key = Keys.NumPad0 Then
            If RRRBot.REC_CAR2.Count > 0 Then
                Game.Console.Print("CMasS:  " & CHandlingData.getModelHandlingFloat(RRRBot.REC_CAR2(0), CHandlingData.CVehicleInfo.centreOfMassZ))
            End If
        End If
        If RRR_Common.FILE_EDITING_ON Then
            If e.Key >= Keys.D0 And e.Key <= Keys.D9 Then
                ' D0 to D9 have key codes 48 to 57, which are the character codes of '0' to '9'.
                ' Converting the key to its number and passing it through ASCII_INT_TO_STRING
                ' therefore appends the typed digit; for example, D7 gives 55 and adds '7'.
                RRR_Common.FILE_EDITED_NAME &= Convert.ToChar(Native.Function.Call(Of String)("ASCII_INT_TO_STRING", Int32.Parse(e.Key)))
                DrawHUD.showInfo("~y~" & RRR_Common.FILE_EDITED_NAME, False, 5000)
            End If
            ' Backspace drops the last character and leaves an empty name empty. The same key also
            ' opens the help text in RecToMemory_Tick.
            If e.Key = Keys.Back Then
                If RRR_Common.FILE_EDITED_NAME.Length > 0 Then RRR_Common.FILE_EDITED_NAME = RRR_Common.FILE_EDITED_NAME.Substring(0, RRR_Common.FILE_EDITED_NAME.Length - 1)
                DrawHUD.showInfo("~y~" & RRR_Common.FILE_EDITED_NAME, False, 5000)
            End If
            If e.Key = Keys.Enter Then
                ' Enter runs the search with the typed name and stores it as the current slot's
                ' PATH_FILE entry, which F9, F12, O and the Backspace help lookup then use. An
                ' empty name is stored as it is.
                InterCom.search(New ParameterCollection({RRR_Common.FILE_EDITED_NAME}))
                RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT) = RRR_Common.FILE_EDITED_NAME
                Game.Console.Print("Updated filename to: " & RRR_Common.FILE_EDITED_NAME)
                RRR_Common.FILE_EDITING_ON = False
                DrawHUD.showInfo("File updated to ~y~" & RRR_Common.FILE_EDITED_NAME, False, 5000)
            End If
        End If
        Select Case e.Key
            Case Keys.Q
                If RRRBot.REC_CAR2.Count > RRR_Common.CURRENT_BOT Then
                    ' Hands the selected bot to AI at the recorded playback speed (1).
                    Native.Function.Call("CHANGE_PLAYBACK_TO_USE_AI", RRRBot.REC_CAR2.Item(RRR_Common.CURRENT_BOT))
                    Native.Function.Call("SET_PLAYBACK_SPEED", RRRBot.REC_CAR2.Item(RRR_Common.CURRENT_BOT), 1)
                End If

            Case Keys.J
                ' J looks for a vehicle within 10 units of the player. The passenger entry task is
                ' always issued; with left Control held, the player is also warped straight into
                ' the driver's seat.
                Dim closestVeh As Vehicle = World.GetClosestVehicle(Game.LocalPlayer.Character.Position, 10)

                If Game.Exists(closestVeh) Then
                    Game.LocalPlayer.Character.Task.EnterVehicle(closestVeh, VehicleSeat.AnyPassenger)

                    If Game.isKeyPressed(Keys.LControlKey) Then
                        Game.LocalPlayer.Character.WarpIntoVehicle(closestVeh, VehicleSeat.Driver)
                    End If
                End If
            Case Keys.Oemplus
                ' Plus and minus step the menu group by one; no range check is done here.
                GTAMenu.gotoMenu(GTAMenu.MENU_GROUP_ID + 1, True)

            Case Keys.OemMinus
                GTAMenu.gotoMenu(GTAMenu.MENU_GROUP_ID - 1, True)

            Case Keys.G

            ' NumPad7 moves the camera to the next path position and wraps to 0 after the last
            ' one; NumPad9 moves back and wraps to the last one. Example: with 5 positions, 4 goes
            ' to 0 on NumPad7, and 0 goes to 4 on NumPad9.
            Case Keys.NumPad7
                If RRRBot.CAM_SEL_PATH_POS + 1 < RRR_Common.CAM_PATH_POSITIONS.Count Then
                    RRRBot.CAM_SEL_PATH_POS += 1
                    RRR_Cam.warpCamToNextCurve(New ParameterCollection({RRRBot.CAM_SEL_PATH_POS}))
                Else
                    RRRBot.CAM_SEL_PATH_POS = 0
                    RRR_Cam.warpCamToNextCurve(New ParameterCollection({RRRBot.CAM_SEL_PATH_POS}))
                End If
            Case Keys.NumPad9
                If RRRBot.CAM_SEL_PATH_POS - 1 >= 0 Then
                    RRRBot.CAM_SEL_PATH_POS -= 1
                    RRR_Cam.warpCamToNextCurve(New ParameterCollection({RRRBot.CAM_SEL_PATH_POS}))
                Else
                    RRRBot.CAM_SEL_PATH_POS = RRR_Common.CAM_PATH_POSITIONS.Count - 1
                    RRR_Cam.warpCamToNextCurve(New ParameterCollection({RRRBot.CAM_SEL_PATH_POS}))
                End If
            ' V inside a vehicle sets RRR_Common.IS_GAME_HACKED_CAM. With left Control, the free
            ' camera is created if needed and, if it is inactive, is first placed at the game
            ' camera's position and direction before activation, then aimed at the player's car.
            Case Keys.V
                If Game.LocalPlayer.Character.isSittingInVehicle() Then
                    RRR_Common.IS_GAME_HACKED_CAM = True
                    If Game.isKeyPressed(Keys.LControlKey) Then
                        If Not Game.Exists(RRR_Common.WEB_CAM) Then
                            RRR_Common.WEB_CAM = New GTA.Camera
                        End If
                        If Not RRR_Common.WEB_CAM.isActive Then
                            RRR_Common.WEB_CAM.Position = Game.CurrentCamera.Position()
                            RRR_Common.WEB_CAM.Direction = Game.CurrentCamera.Direction()
                            RRR_Cam.activateCam()
                            RRR_Common.IS_POINTED = True
                            Native.Function.Call("POINT_CAM_AT_VEHICLE", RRR_Common.WEB_CAM, Game.LocalPlayer.Character.CurrentVehicle)
                            RRR_Cam.CAM_POINTED_ENTITY = Game.LocalPlayer.Character.CurrentVehicle
                            RRR_Cam.WEB_CAM_STATE = True
                        End If
                    End If
                End If
            Case Keys.Oemcomma
                ' Comma selects the previous bot, stopping at 0, and re-aims the camera only when
                ' it is active, since the empty first branch skips an inactive camera.
                If RRR_Common.CURRENT_BOT - 1 >= 0 Then RRR_Common.CURRENT_BOT -= 1
                DrawHUD.showInfo("Selected bot " & RRR_Common.CURRENT_BOT, False, 5000)
                If Game.Exists(RRR_Common.WEB_CAM) Then
                    If Not RRR_Common.WEB_CAM.isActive Then
                    ElseIf RRRBot.REC_CAR2.Count > RRR_Common.CURRENT_BOT Then
                        RRR_Common.IS_POINTED = True
                        Native.Function.Call("POINT_CAM_AT_VEHICLE", RRR_Common.WEB_CAM, RRRBot.REC_CAR2.Item(RRR_Common.CURRENT_BOT))
                        RRR_Cam.CAM_POINTED_ENTITY = RRRBot.REC_CAR2.Item(RRR_Common.CURRENT_BOT)
                    End If
                End If
            Case Keys.OemPeriod
                ' Period selects the next bot, stopping at the last index, then re-aims an active
                ' camera the same way.
                If RRR_Common.CURRENT_BOT + 1 < RRRBot.REC_CAR2.Count Then RRR_Common.CURRENT_BOT += 1
                DrawHUD.showInfo("Selected bot " & RRR_Common.CURRENT_BOT, False, 5000)
                If Game.Exists(RRR_Common.WEB_CAM) Then
                    If RRR_Common.WEB_CAM.isActive = True And RRRBot.REC_CAR2.Count > RRR_Common.CURRENT_BOT Then

                        RRR_Common.IS_POINTED = True
                        Native.Function.Call("POINT_CAM_AT_VEHICLE", RRR_Common.WEB_CAM, RRRBot.REC_CAR2.Item(RRR_Common.CURRENT_BOT))
                        RRR_Cam.CAM_POINTED_ENTITY = RRRBot.REC_CAR2.Item(RRR_Common.CURRENT_BOT)
                    End If
                End If
            Case Keys.F7
                ' F7 flips bot 0's track drawing; in edit mode, a left click can only turn it on.
                InterCom.BOTS.Item(0).DRAW_TRACK = Not InterCom.BOTS.Item(0).DRAW_TRACK

            Case Keys.F12
                ' F12 saves under the slot's file name twice, first with False and then with True,
                ' then exports the scores.
                INIFile.saveBot(RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT), False)
                INIFile.saveBot(RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT), True)
                R3_Scores.exportScores()
                DrawHUD.showInfo("Exported current ped and vehicle models...", False, 5000)

            Case Keys.Add
                ' Add raises the slot by one up to 50, and Subtract below lowers it to no less
                ' than 1; the HUD shows the slot either way. Example: at 50, Add keeps 50.
                ' gtTimer_Tick reads the same Add key for C_REC.
                If RRR_Common.RRR_SLOT < 50 Then
                    RRR_Common.RRR_SLOT += 1
                Else
                    RRR_Common.RRR_SLOT = 50
                End If
                DrawHUD.showInfo("Setting RRR slot to " & RRR_Common.RRR_SLOT, False, 5000)
            Case Keys.F9
                ' F9 reloads all INI data for the slot's file, then re-runs the dangerous-curve
                ' check with no arguments, the same call the 'test' command makes.
                INIFile.loadAll(RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT), RRR_Common.RRR_SLOT)
                RRR_Checkpoints.checkDangerousCurves(New ParameterCollection({}))
            Case Keys.X

                If Game.Exists(RRR_Common.WEB_CAM) Then
                    If RRR_Common.WEB_CAM.isActive Then
                        ' X releases the camera from its target when the camera is active;
                        ' IS_POINTED is cleared even when there is no camera.
                        Native.Function.Call("UNPOINT_CAM", RRR_Common.WEB_CAM)
                        DrawHUD.showInfo("Camera back to free", False, 5000)
                    End If
                End If
                RRR_Common.IS_POINTED = False


            Case Keys.Z
                ' Z resets the first three max speeds to 1.0, so BOT_MAX_SPEED must hold at least
                ' three entries. With left Control, it also aims the active camera at the selected
                ' bot.
                RRR_Common.BOT_MAX_SPEED.Item(0) = 1.0F
                RRR_Common.BOT_MAX_SPEED.Item(1) = 1.0F
                RRR_Common.BOT_MAX_SPEED.Item(2) = 1.0F
                Dim playerVehicle As GTA.base.iAddressableObject = Game.LocalPlayer.Character.CurrentVehicle
                ' Prints the player vehicle's memory address in hex; on foot there is none.
                If playerVehicle IsNot Nothing Then Game.Console.Print(Hex(playerVehicle.MemoryAddress()))
                If RRRBot.REC_CAR2.Count > RRR_Common.CURRENT_BOT Then
                    If Game.isKeyPressed(Keys.LControlKey) Then
                        If Game.Exists(RRR_Common.WEB_CAM) Then
                            If RRR_Common.WEB_CAM.isActive Then
                                RRR_Common.IS_POINTED = True
                                Native.Function.Call("POINT_CAM_AT_VEHICLE", RRR_Common.WEB_CAM, RRRBot.REC_CAR2.Item(RRR_Common.CURRENT_BOT))
                                RRR_Cam.CAM_POINTED_ENTITY = RRRBot.REC_CAR2.Item(RRR_Common.CURRENT_BOT)
                            End If
                        End If
                    End If
                End If
            Case Keys.H
                ' H reads a position from the slot's recording in memory and stores it as
                ' RRR_Common.CHECKPOINT_PT.
                RRR_Common.CHECKPOINT_PT = RRR_FileData.readPosFromMemory(RRR_Common.RRR_SLOT, 5)

                DrawHUD.showInfo("Set checkpoint", False, 5000)
            Case Keys.End
                ' End prints the slot's null-check result before and after releasing its pointer,
                ' so the console shows whether the release changed it.
                Game.Console.Print(MemBiter.Functions.checkNull(RRR_Common.RRR_SLOT))
                If MemBiter.Functions.releaseRRRPointer(RRR_Common.RRR_SLOT) Then
                    Game.Console.Print("Deleted")
                Else
                    Game.Console.Print("Cant delete")
                End If
                Game.Console.Print(MemBiter.Functions.checkNull(RRR_Common.RRR_SLOT))
            Case Keys.Subtract
                If RRR_Common.RRR_SLOT - 1 >= 1 Then RRR_Common.RRR_SLOT = RRR_Common.RRR_SLOT - 1
                DrawHUD.showInfo("Setting RRR slot to " & RRR_Common.RRR_SLOT, False, 5000)
            Case Keys.D2
                If Not Player.Character.isSittingInVehicle() Then Exit Sub
                ' 2 skips ahead in the player's playback, but only while the slot is playing on
                ' that car.
                If Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", Player.Character.CurrentVehicle, RRR_Common.RRR_SLOT) = True Then
                    Native.Function.Call("SKIP_TIME_IN_PLAYBACK_RECORDED_CAR", Player.Character.CurrentVehicle, 720.0)
                    DrawHUD.showInfo("Skipping time forward", False, 5000)
                End If
            Case Keys.W
                If Player.Character.isSittingInVehicle() = False Then Exit Sub
            Case Keys.S
                If Player.Character.isSittingInVehicle() = False Then Exit Sub

            Case Keys.R

            Case Keys.D3
                If Not Player.Character.isSittingInVehicle() Then Exit Sub
                ' 3 requests the slot's recording and starts looped playback only if it is already
                ' loaded. A press made before loading finishes only sends the request, so a second
                ' press is needed. 9 below starts looped playback without a request, and only when
                ' nothing is playing yet.
                Native.Function.Call("REQUEST_CAR_RECORDING", RRR_Common.RRR_SLOT)
                If Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", RRR_Common.RRR_SLOT) = True Then
                    RRRBot.IS_LOOPED = True
                    RRRBot.IS_CLEARED = False

                    Native.Function.Call("START_PLAYBACK_RECORDED_CAR_LOOPED", Player.Character.CurrentVehicle, RRR_Common.RRR_SLOT)
                    DrawHUD.showInfo("Playing looped", False, 5000)
                End If
            Case Keys.Pause

                ' Its own flag: RRRBot.IS_PAUSED is the race's pause, set while bots wait on the grid.
                GAME_PAUSED = Not GAME_PAUSED
                ' Script pausing is disabled both before and after Game.Pause, so this handler
                ' still receives the next Pause press that unpauses.
                If GAME_PAUSED Then
                    Common.debugThis("GAME SIMULATION PAUSED", "")
                    Native.Function.Call("ALLOW_THIS_SCRIPT_TO_BE_PAUSED", False)
                    Game.Pause()
                    Native.Function.Call("ALLOW_THIS_SCRIPT_TO_BE_PAUSED", False)
                Else
                    Game.Unpause()
                    Common.debugThis("GAME SIMULATION UNPAUSED", "")
                End If
            Case Keys.D8
                Dim playerVehicle As Vehicle

                playerVehicle = Player.Character.CurrentVehicle
                If Game.Exists(playerVehicle) Then
                    ' 8 moves the player to the front passenger seat and, if the driver seat is
                    ' then empty, creates a driver and clears its tasks. The HUD message shows
                    ' even when the player has no vehicle.
                    Player.Character.WarpIntoVehicle(Player.Character.CurrentVehicle, VehicleSeat.RightFront)
                    If Not Game.Exists(playerVehicle.GetPedOnSeat(VehicleSeat.Driver)) Then


                        Dim newPed As Ped = playerVehicle.CreatePedOnSeat(VehicleSeat.Driver)

                        If Game.Exists(newPed) Then
                            newPed.Task.ClearAll()
                        End If
                    End If

                End If
                DrawHUD.showInfo("Driver added", False, 5000)

            Case Keys.D1
                If Not Player.Character.isSittingInVehicle() Then Exit Sub
                ' 1 stops the slot's playback on the player's car, unless left Control is held.
                If Not Game.isKeyPressed(Keys.LControlKey) Then
                    If Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", Player.Character.CurrentVehicle, RRR_Common.RRR_SLOT) = True Then
                        Native.Function.Call("STOP_PLAYBACK_RECORDED_CAR", Player.Character.CurrentVehicle)
                        DrawHUD.showInfo("Stopping playback...", False, 5000)
                    End If
                End If
            Case Keys.D9
                If Not Player.Character.isSittingInVehicle() Then Exit Sub
                If Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", Player.Character.CurrentVehicle, RRR_Common.RRR_SLOT) = False Then
                    If Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", RRR_Common.RRR_SLOT) = True Then
                        RRRBot.IS_LOOPED = True
                        RRRBot.IS_CLEARED = False

                        Native.Function.Call("START_PLAYBACK_RECORDED_CAR_LOOPED", Player.Character.CurrentVehicle, RRR_Common.RRR_SLOT)
                        DrawHUD.showInfo("Playing looped", False, 5000)
                    End If
                End If
            Case Keys.D4
                If Not Player.Character.isSittingInVehicle() Then Exit Sub
                ' 4 marks playback as cleared, zeroes REC_PLAYING, stops the car's playback, then
                ' clears the slot's recording memory.
                RRRBot.IS_CLEARED = True
                RRRBot.REC_PLAYING = 0
                Native.Function.Call("STOP_PLAYBACK_RECORDED_CAR", Player.Character.CurrentVehicle)


                RRR_FileData.clearRecMem(False, RRR_Common.RRR_SLOT)
                DrawHUD.showInfo("RAM Rec cleared", False, 5000)
            Case Keys.D5
                If Not Player.Character.isSittingInVehicle() Then Exit Sub

                ' 5 shows the slot's total duration, prints the car's current position in the
                ' recording, then moves the recording to the point nearest the car's coordinates.
                DrawHUD.showInfo(Native.Function.Call(Of Single)("GET_TOTAL_DURATION_OF_CAR_RECORDING", RRR_Common.RRR_SLOT), False, 5000)
                Game.Console.Print(Native.Function.Call(Of Single)("FIND_POSITION_IN_RECORDING", Player.Character.CurrentVehicle))
                Native.Function.Call("SET_RECORDING_TO_POINT_NEAREST_TO_COORS", Player.Character.CurrentVehicle, RRR_Common.RRR_SLOT, Player.Character.CurrentVehicle.Position.X, Player.Character.CurrentVehicle.Position.Y, Player.Character.CurrentVehicle.Position.Z, 1)
            Case Keys.D6
                If Player.Character.isSittingInVehicle = False Then Exit Sub

            Case Keys.D7

            Case Keys.F6

            Case Keys.O
                ' Ctrl+O shows the commands help, with the readme as fallback. Plain O acts only
                ' while the options menu is open: in the SlotsExtended group it builds the slot's
                ' stats from memory; otherwise it loads the help file for the selected item and,
                ' failing that, for the group. Afterwards it toggles the long text the same way
                ' Backspace does in Tick.
                If Game.isKeyPressed(Keys.LControlKey) Then
                    If Not RRR_FileData.reloadDisclaimer("help\commands.txt") Then
                        RRR_FileData.reloadDisclaimer("r3play_readme.txt")
                    End If

                Else
                    If GTAMenu.DISPLAY_OPTIONS = True Then
                        If GTAMenu.MENU_GROUP_ID = GTAMenu.MENU_GROUP_NAMES.SlotsExtended Then
                            RRR_FileData.TXT_DISPLAIMER_LINES.Clear()
                            RRR_FileData.TXT_DISPLAIMER_LINES.Add("Carrec: ~y~" & RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT))
                            RRR_FileData.TXT_DISPLAIMER_LINES.Add("~n~")
                            RRR_FileData.TXT_DISPLAIMER_LINES.Add("Count: " & RRR_FileData.getTotalRecCount(RRR_Common.RRR_SLOT))
                            ' Size is the record count times 32, the record size used throughout
                            ' this class.
                            RRR_FileData.TXT_DISPLAIMER_LINES.Add("Size (kb): " & (RRR_FileData.getTotalRecCount(RRR_Common.RRR_SLOT) * 32))
                            RRR_FileData.TXT_DISPLAIMER_LINES.Add("Distance: " & RRR_FileData.getTotalDistance(RRR_Common.RRR_SLOT))
                            ' The time shown is that of the last record, at index count minus 1.
                            RRR_FileData.TXT_DISPLAIMER_LINES.Add("Time: " & RRR_FileData.readTimeFromMemory(RRR_Common.RRR_SLOT, RRR_FileData.getTotalRecCount(RRR_Common.RRR_SLOT) - 1))

                            RRR_FileData.TXT_DISPLAIMER_LINES.Add("Status: " & RRR_FileData.getRecStatus(RRR_Common.RRR_SLOT))
                        Else
                            If Not RRR_FileData.reloadDisclaimer("help\" & GTAMenu.MENU_ITEMS(GTAMenu.GTA_MENU_ITEM) & ".txt") Then
                                RRR_FileData.reloadDisclaimer("help\" & [Enum].GetName(GetType(GTAMenu.MENU_GROUP_NAMES), GTAMenu.MENU_GROUP_ID) & ".txt")
                            End If
                        End If

                    End If

                End If

                GTAMenu.SHOW_LONG_TEXT = True
                If Not isBackDown Then
                    If GTAMenu.LONG_TEXT_DELAY > Common.getTimerA Then
                        GTAMenu.LONG_TEXT_DELAY = 1
                    Else
                        GTAMenu.LONG_TEXT_DELAY = Common.getTimerA + 10000
                    End If
                End If
                isBackDown = True

            Case Keys.T

            Case Keys.U

                ' U hands every bot that is playing the slot to AI at its BOT_MAX_SPEED entry. i
                ' counts every entry, missing vehicles included, so it stays aligned with
                ' BOT_MAX_SPEED and BOT_AI; BOT_AI is set for every existing bot, even one that
                ' was not playing. The player's car, if it is playing, uses Common.FloatValue as
                ' its speed.
                Dim i As Int32 = 0
                For Each veh As GTA.Vehicle In RRRBot.REC_CAR2
                    If Game.Exists(veh) Then
                        If Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", veh, RRR_Common.RRR_SLOT) = True Then
                            Native.Function.Call("CHANGE_PLAYBACK_TO_USE_AI", veh)
                            Native.Function.Call("SET_PLAYBACK_SPEED", veh, RRR_Common.BOT_MAX_SPEED(i))

                        End If

                        RRRBot.BOT_AI(i) = True
                    End If
                    i = i + 1
                Next
                If Player.Character.isSittingInVehicle() Then
                    If Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", Player.Character.CurrentVehicle, RRR_Common.RRR_SLOT) = True Then
                        Native.Function.Call("CHANGE_PLAYBACK_TO_USE_AI", Player.Character.CurrentVehicle)
                        Native.Function.Call("SET_PLAYBACK_SPEED", Player.Character.CurrentVehicle, Common.FloatValue)


                    End If
                End If


            Case Keys.I

            Case Keys.Delete
                ' Delete removes the arrow object, drops the reference even if the object no
                ' longer existed, and clears all loaded data.
                If Game.Exists(RRR_Common.ARROW) Then RRR_Common.ARROW.Delete()
                RRR_Common.ARROW = Nothing
                RRR_FileData.clearAllData()
        End Select

    End Sub

    ''' <summary>
    ''' Console 'sset': adds Common.FloatValue to the float at offset 28 of each record in the
    ''' active slot, directly in game memory. Nothing changes unless both the data pointer and the
    ''' computed record count are positive.
    ''' </summary>
    Public Sub sset(ByVal e As ParameterCollection)
        Dim c_base As Int32 = MemBiter.Functions.GetInt(4, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr + RRR_Common.RRR_SLOT * 16)
        Dim c_size As Int32 = MemBiter.Functions.GetInt(8, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr + RRR_Common.RRR_SLOT * 16) / 32
        Game.Console.Print(c_size / 32)
        If c_base > 0 And c_size > 0 Then
            For p As Int32 = 0 To c_size - 1
                MemBiter.Functions.SetFloat(28, c_base + 32 * p, MemBiter.Functions.GetFloat(28, c_base + 32 * p) + Common.FloatValue)
            Next
        End If
    End Sub

#Region "Backup"
    ''' <summary>
    ''' Holds a Handle that starts at 0. Exists has an empty body, so it returns False, VB's default
    ''' for Boolean.
    ''' </summary>
    Public Class Ix
        Inherits GTA.base.iBaseObject


        Public Handle As Int32 = 0




        Public Function [Exists]() As Boolean

        End Function
    End Class

    ''' <summary>
    ''' Adds nothing to GTA.base.Object.
    ''' </summary>
    Public Class cPed
        Inherits GTA.base.Object

    End Class


#End Region
End Class
