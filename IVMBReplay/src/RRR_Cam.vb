' Holds the free camera's shared state and the routines that drive it. These routines switch
' WEB_CAM on and off, restore the player, fly the camera on each tick, move an edit marker with
' the mouse and warp the camera to a recorded path point. activateCam and deactivateCam create the
' camera first when it is missing, so callers need not check. killCam restores the same player
' state as BotDriver's F6 handler. editNew adds to EDITED_POS across ticks, and EDITING_ADD_NEW
' records that the marker's start has already been placed.
Imports GTA
Imports System.Windows.Forms
Imports GTA.Native
Imports System.Drawing
Imports System.IO.Directory
Imports System.IO.Path
Imports System.IO.File

Module RRR_Cam


    Public WEB_CAM_STATE As Boolean = False

    Public CAM_POINTED_ENTITY As Vehicle = Nothing

    Public isRightDown As Boolean = False


    ''' <summary>
    ''' EDITED_POS keeps the marker position between editNew calls. While EDITING_ADD_NEW is False,
    ''' the next editNew call places it again near the bot's target.
    ''' </summary>
    Public EDITED_POS As New Vector3
    Public EDITING_ADD_NEW As Boolean = False

    Public CURRENT_PLAYBACK_SPEED As Single = 1.0

    ''' <summary>
    ''' The camera is created first if missing, and the second Exists check guards against a
    ''' creation that did not give a live camera.
    ''' </summary>
    Public Sub deactivateCam()
        If Game.Exists(WEB_CAM) = False Then
            WEB_CAM = New Camera
        End If
        If Game.Exists(WEB_CAM) = True Then
            WEB_CAM.Deactivate()
        End If

    End Sub

    ''' <summary>
    ''' Only acts when the camera exists and is active. It restores the local player the same way
    ''' BotDriver does for F6.
    ''' </summary>
    Public Sub killCam()
        If Game.Exists(WEB_CAM) Then
            If WEB_CAM.isActive Then
                WEB_CAM_STATE = False
                deactivateCam()
                IS_GAME_HACKED_CAM = False

                Game.LocalPlayer.CanControlCharacter = True
                Game.LocalPlayer.Character.Visible = True
                Game.LocalPlayer.Character.FreezePosition = False
                If Game.LocalPlayer.Character.isSittingInVehicle Then
                    Game.LocalPlayer.Character.CurrentVehicle.Visible = True
                    Native.Function.Call("SET_CAR_COLLISION", Game.LocalPlayer.Character.CurrentVehicle, True)
                End If
                Native.Function.Call("SET_CHAR_COLLISION", Game.LocalPlayer.Character, True)

            End If

        End If

    End Sub

    Public Sub editNew()
        ' Only runs while the playback index is inside the recording.
        If BOTS(0).REC_POS.Count > BOTS(0).REC_CURRENT(0) Then
            'get movements

            Dim step_divisor_X As Single = 10
            Dim step_divisor_Y As Single = 10
            Dim p As PointF = Game.Mouse.Movement
            Dim camHead As Single = Game.CurrentCamera.Heading
            Dim camDirection As Vector3 = Helper.HeadingToDirection(camHead)

            If EDITING_ADD_NEW = False Then
                EDITING_ADD_NEW = True
                camDirection = Helper.HeadingToDirection(camHead)
                step_divisor_X = 20 / (100 * 0.1)
                ' The first call places the marker one unit ahead of TARGETPOS(0) along the camera
                ' heading.
                EDITED_POS = (BOTS(0).TARGETPOS(0) + camDirection)
                Game.DisplayText("ADDING DATA")
            End If


            If RRR_Common.WEB_CAM.isActive Then

            End If


            If p.X > 0 Then
                camDirection = Helper.HeadingToDirection(camHead - 90)
                ' Dividing by 20/(100*|dx|) multiplies the step by 5*|dx|. For example, p.X = 2
                ' gives a divisor of 0.1, which moves the marker 10 units toward the camera's
                ' right (heading - 90) in this call.
                step_divisor_X = 20 / (100 * Math.Abs(p.X))
            ElseIf p.X < 0 Then
                camDirection = Helper.HeadingToDirection(camHead + 90)
                step_divisor_X = 20 / (100 * Math.Abs(p.X))
            Else
                ' With no mouse movement the vector is zero, so the division that follows leaves
                ' the marker where it is.
                camDirection = New Vector3(0, 0, 0)
            End If

            camDirection = camDirection / step_divisor_X
            EDITED_POS += camDirection


            step_divisor_Y = 10
            If p.Y > 0 Then
                ' Positive p.Y uses heading - 180, so moving the mouse that way pulls the marker
                ' back toward the camera, and negative p.Y pushes it forward.
                camDirection = Helper.HeadingToDirection(camHead - 180)
                step_divisor_Y = 20 / (100 * Math.Abs(p.Y))
            ElseIf p.Y < 0 Then
                camDirection = Helper.HeadingToDirection(camHead)
                step_divisor_Y = 20 / (100 * Math.Abs(p.Y))
            Else
                camDirection = New Vector3(0, 0, 0)
            End If

            camDirection = camDirection / step_divisor_Y
            EDITED_POS += camDirection
            ' The checkpoint is drawn on every call, so the marker stays visible while it is
            ' moved.
            Native.Function.Call("DRAW_CHECKPOINT", EDITED_POS.X, EDITED_POS.Y, EDITED_POS.Z, 2.3, 100, 30, 255)

        End If


    End Sub

    ''' <summary>
    ''' Console command taking one whole-number index into CAM_PATH_POSITIONS. It lifts the camera
    ''' 10 units above that point and aims it at the point 10 records later. Nothing happens if
    ''' that later record is past the total count.
    ''' </summary>
    Sub warpCamToNextCurve(ByVal e As GTA.ParameterCollection)
        If Game.Exists(WEB_CAM) Then
            If e.Count = 1 Then
                Dim startFrom As Integer
                If Integer.TryParse(e(0), startFrom) Then
                    If RRR_Common.CAM_PATH_POSITIONS.Count > startFrom And startFrom >= 0 Then
                        Dim tempCamPos As Vector3 = RRR_FileData.readPosFromMemory(RRR_Common.RRR_SLOT, (RRR_Common.CAM_PATH_POSITIONS(startFrom)))
                        Dim countTo As Integer = RRR_FileData.getTotalRecCount(RRR_Common.RRR_SLOT)

                        ' For example, if CAM_PATH_POSITIONS(startFrom) is 50, the aim point is
                        ' record 60, which needs a total count above 60.
                        If RRR_Common.CAM_PATH_POSITIONS(startFrom) + 10 < countTo Then
                            Dim tempCamTarget As Vector3 = RRR_FileData.readPosFromMemory(RRR_Common.RRR_SLOT, RRR_Common.CAM_PATH_POSITIONS(startFrom) + 10)
                            tempCamPos.Z = tempCamPos.Z + 10

                            RRR_Common.WEB_CAM.Position = tempCamPos
                            ' The old target is unpointed before the new one is set. IS_POINTED
                            ' then stops watchCamMovement from overwriting this aim.
                            Native.Function.Call("UNPOINT_CAM", WEB_CAM)
                            Native.Function.Call("POINT_CAM_AT_COORD", WEB_CAM, tempCamTarget.X, tempCamTarget.Y, tempCamTarget.Z)
                            RRR_Common.IS_POINTED = True
                            DrawHUD.showInfo("Warped", False, 5000)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same as deactivateCam, but activates the camera.
    ''' </summary>
    Public Sub activateCam()
        If Game.Exists(WEB_CAM) = False Then
            WEB_CAM = New Camera
        End If


        If Game.Exists(WEB_CAM) = True Then
            WEB_CAM.Activate()
        End If

    End Sub

    ''' <summary>
    ''' Runs each tick. While the free camera is active and not pointed at anything, the player
    ''' gives up control; W/S move the camera along its direction, A/D sideways, E/C up and down
    ''' (Left Shift five times faster), and the mouse turns it unless R is held for editing.
    ''' </summary>
    Public Sub watchCamMovement()
        If Not Game.Exists(WEB_CAM) OrElse Not WEB_CAM.isActive OrElse IS_POINTED Then Exit Sub
        Game.LocalPlayer.CanControlCharacter = False
        Dim stp As Single = 1.0F
        If Game.isKeyPressed(Keys.LShiftKey) Then stp = 5.0F
        ' heading - 90 is the camera's right, so D moves right and A moves left. Steps are applied
        ' once per tick, so the speed follows the frame rate.
        Dim side As Vector3 = Helper.HeadingToDirection(WEB_CAM.Heading - 90)
        If Game.isKeyPressed(Keys.W) Then WEB_CAM.Position += WEB_CAM.Direction * stp
        If Game.isKeyPressed(Keys.S) Then WEB_CAM.Position -= WEB_CAM.Direction * stp
        If Game.isKeyPressed(Keys.D) Then WEB_CAM.Position += side * stp
        If Game.isKeyPressed(Keys.A) Then WEB_CAM.Position -= side * stp
        If Game.isKeyPressed(Keys.E) Then WEB_CAM.Position += New Vector3(0, 0, stp)
        If Game.isKeyPressed(Keys.C) Then WEB_CAM.Position -= New Vector3(0, 0, stp)

        Dim p As PointF = Game.Mouse.Movement
        If (p.X <> 0 Or p.Y <> 0) And Not Game.isKeyPressed(Keys.R) Then
            ' Right turns toward a lower heading; the pitch stays within about 80 degrees.
            Dim pitch As Double = System.Math.Asin(System.Math.Max(-0.98, System.Math.Min(0.98, WEB_CAM.Direction.Z))) - p.Y * 0.005
            WEB_CAM.Direction = Helper.HeadingToDirection(WEB_CAM.Heading - p.X * 0.5F) * CSng(System.Math.Cos(pitch)) + New Vector3(0, 0, CSng(System.Math.Sin(pitch)))
        End If
    End Sub

End Module
