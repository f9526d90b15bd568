' Each tick, this script moves the free camera, asks about overwriting a file, draws the first
' bot's recorded track and finish checkpoint (only while it is not recording), lets InterCom watch
' the bot and draws the HUD. Key presses toggle the menu, step the watched driver index, save the
' current slot, clear file data, toggle the free camera with F6 and toggle recording with F10. The
' tick and key handlers do not pass data to each other; they share globals such as BOTS, WEB_CAM,
' OVERWRITE_QUESTION and RRR_SLOT. Ctrl+Delete and F6 both restore the player's control,
' visibility, freeze state and collision, and those of the player's vehicle.
Imports GTA
Imports System.Windows.Forms
Imports GTA.Native


Public Class BotDriver
    Inherits Script

    Dim WARP_ON_SHUFFLE As Boolean = False


    Dim ZOOM As Single = 30.0F

    Public CAMERA_POS As Integer = 0

    Dim MOUSE_CHECK As Boolean = False 'when left button is on we try to toggle from cam to closest and back only once and not all the time
    Dim MOUSE_CLICKED As Boolean = False
    Dim MOUSE_ON_POS As New Vector3
    Dim MOUSE_OFF_POS As New Vector3
    Dim MOUSE_LAST_POINT As Integer = 0
    Dim MOUSE_TEST As Integer = 0



    Dim MENU_CLICK As Boolean = False
    Dim MENU_SUB_ID As Integer = 0


    Public PLAYERS_HANDLING As Integer = 0 ' 0 nothingToexplain, 1 default you started to drive manually, 2 DRIVE  TO, 3 GOTO

    Dim EDITING_NO_CYCLE As Boolean = False


    ''' <summary>
    ''' Registers the "file" console command, which goes to InterCom.setFileName, and builds the
    ''' start menu. It also tells the game not to pause this script and disables the pause menu, so
    ''' ticks keep running.
    ''' </summary>
    Public Sub New()
        BindConsoleCommand("file", AddressOf InterCom.setFileName)
        DrawHUD.initStartMenu()
        Native.Function.Call("ALLOW_THIS_SCRIPT_TO_BE_PAUSED", False)
        Native.Function.Call("DISABLE_PAUSE_MENU", True)
    End Sub


    Private Sub BotDriver_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
        RRR_Cam.watchCamMovement()

        ' The overwrite answer comes from held Y/N keys rather than a key event, so the question
        ' is polled on every tick until it is answered.
        If OVERWRITE_QUESTION = True Then
            acivateOverWrite()
        End If
        If BOTS(0).DRAW_TRACK = True And BOTS(0).REC = False Then
            If BOTS(0).REC_POS.Count > 0 Then
                drawFinishLine()
                ' TARGETPOS(0) is set to the point at the current playback index before drawTrack,
                ' so the drawn target follows playback. REC_CURRENT(0) must stay below
                ' REC_POS.Count here.
                BOTS(0).TARGETPOS(0) = BOTS(0).REC_POS(BOTS(0).REC_CURRENT(0))
                BOTS(0).drawTrack(0)
            End If
        End If
        InterCom.watchBot()
        DrawHUD.drawHud()
    End Sub

    Private Sub BotDriver_KeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If e.Key = INIFile.KEY_MENU_OPEN Then
            GTAMenu.DISPLAY_OPTIONS = Not GTAMenu.DISPLAY_OPTIONS
        End If

        ' The two bracket-area keys keep CURRENT_CAM_ID within 0 to MAX_DRIVERS-1. For example,
        ' with MAX_DRIVERS of 4, pressing OemPipe at 3 changes nothing.
        If e.Key = Keys.OemQuotes Then
            If RRR_FileData.CURRENT_CAM_ID - 1 >= 0 Then
                RRR_FileData.CURRENT_CAM_ID -= 1
            End If

        ElseIf e.Key = Keys.OemPipe Then
            If RRR_FileData.CURRENT_CAM_ID + 1 < InterCom.MAX_DRIVERS Then
                RRR_FileData.CURRENT_CAM_ID += 1
            End If

        ElseIf e.Key = Keys.Home Then
            ' Settings are saved to the INI first in every case. The record file path is the
            ' install folder's scripts directory plus PATH_DIR, the slot name and ".txt". If that
            ' file exists, the export waits for the Y/N prompt checked on each tick.
            INIFile.saveBot(PATH_FILE(RRR_SLOT), False)
            If IO.File.Exists(GTA.Game.InstallFolder & "\scripts\" & BOTS(0).PATH_DIR & PATH_FILE(RRR_SLOT) & ".txt") Then
                OVERWRITE_QUESTION = True
            Else
                BOTS(0).exportRecord(BOTS(0).PATH_DIR & PATH_FILE(RRR_SLOT) & ".txt")
            End If
        ElseIf e.Key = Keys.Delete Then
            ' Only Ctrl+Delete with an active camera tears the camera down. The delete is wrapped
            ' in Try so that a failure is only logged, and then all cams are destroyed.
            If Game.isKeyPressed(Keys.LControlKey) Then
                If Game.Exists(WEB_CAM) Then
                    If WEB_CAM.isActive Then
                        WEB_CAM_STATE = False
                        RRR_Cam.deactivateCam()
                        Game.TimeScale = 1

                        IS_POINTED = False

                        Player.CanControlCharacter = True
                        Player.Character.Visible = True
                        Player.Character.FreezePosition = False
                        If Player.Character.isSittingInVehicle Then
                            Player.Character.CurrentVehicle.Visible = True
                            Native.Function.Call("SET_CAR_COLLISION", Player.Character.CurrentVehicle, True)
                        End If
                        Native.Function.Call("SET_CHAR_COLLISION", Player.Character, True)

                        Try
                            WEB_CAM.Delete()
                            WEB_CAM = Nothing
                            Common.debugThis("tried to delete R deleting", "")
                        Catch ex As Exception
                            Common.debugThis("ErROR deleting", "")

                        End Try

                        Native.Function.Call("DESTROY_ALL_CAMS", True)

                    End If
                End If
            End If
            ' These two lines run on every Delete press, with or without Ctrl, so the file data is
            ' always cleared.
            WEB_CAM_STATE = False
            RRR_FileData.clearAll(True)
        ElseIf e.Key = Keys.F6 Then
            ' The camera is created first if missing, so the isActive check below always has a
            ' camera to test.
            If Not Game.Exists(WEB_CAM) Then
                WEB_CAM = New Camera
            End If

            If WEB_CAM.isActive Then
                WEB_CAM_STATE = False
                RRR_Cam.deactivateCam()
                IS_GAME_HACKED_CAM = False


                Player.CanControlCharacter = True
                Player.Character.Visible = True
                Player.Character.FreezePosition = False
                If Player.Character.isSittingInVehicle Then
                    Player.Character.CurrentVehicle.Visible = True
                    Native.Function.Call("SET_CAR_COLLISION", Player.Character.CurrentVehicle, True)
                End If
                Native.Function.Call("SET_CHAR_COLLISION", Player.Character, True)
            Else

                WEB_CAM_STATE = True
                ' Copying the game camera's position and direction makes the switch happen without
                ' a jump. After this, watchCamMovement takes control away from the player on each
                ' tick.
                WEB_CAM.Position = Game.CurrentCamera.Position
                WEB_CAM.Direction = Game.CurrentCamera.Direction
                RRR_Cam.activateCam()
                IS_GAME_HACKED_CAM = False

            End If

        ElseIf e.Key = Keys.F10 Then
            recordingToggle()

        End If
    End Sub

    ''' <summary>
    ''' Runs on each tick while OVERWRITE_QUESTION is set. Y exports to the same path as the Home
    ''' key, and N drops the request; both clear the flag. Y is checked first, so holding both keys
    ''' counts as yes. Otherwise the prompt is logged again on every tick.
    ''' </summary>
    Sub acivateOverWrite()
        If OVERWRITE_QUESTION Then

            If Game.isKeyPressed(Keys.Y) Then

                Common.debugThis("You selected YES.", "")
                BOTS(0).exportRecord(BOTS(0).PATH_DIR & PATH_FILE(RRR_SLOT) & ".txt")
                OVERWRITE_QUESTION = False
            ElseIf Game.isKeyPressed(Keys.N) Then
                Common.debugThis("You selected NO.", "")

                OVERWRITE_QUESTION = False
            Else
                Common.debugThis("Please press Y or N to confirm overwrite.", "")
            End If

        End If
    End Sub
    Sub debug()

    End Sub

    ''' <summary>
    ''' Shows the checkpoint 2 units above the first point once playback is within the last 20
    ''' points. With 100 points it shows when REC_CURRENT(0) exceeds 80. Tracks under 20 points
    ''' leave it untouched. A missing checkpoint is made here, pointing along the track.
    ''' </summary>
    Sub drawFinishLine()
        If EDIT_CHECKPOINT Is Nothing AndAlso BOTS(0).REC_POS.Count >= 20 Then EDIT_CHECKPOINT = New MissionCheckpoint(BOTS(0).REC_POS(0), BOTS(0).REC_POS(1), 4.0F, Drawing.Color.White)
        If EDIT_CHECKPOINT Is Nothing = False Then
            If BOTS(0).REC_POS.Count - 20 < 0 Then Exit Sub
            If BOTS(0).REC_CURRENT(0) > BOTS(0).REC_POS.Count - 20 Then
                EDIT_CHECKPOINT.Enabled = True
                EDIT_CHECKPOINT.Position = BOTS(0).REC_POS(0) + New Vector3(0, 0, 2)
            Else
                EDIT_CHECKPOINT.Enabled = False
            End If
        End If
    End Sub


End Class
