' Finds dangerous curves in the loaded car recording and draws them as checkpoints whose alpha
' depends on camera distance. It also spawns terrain-tilted marker objects along the recording,
' times laps for bots and the player at a shared checkpoint point, and tracks the player's
' progress through a recording held in game memory. checkDangerousCurves fills
' RRR_DANGEROUS_CURVES, RRR_ULTRA_DANGEROUS_CURVES and CAM_PATH_POSITIONS, which drawDangerous
' draws and botIsInDangerZone reads. checkCheckPoint runs checkVehCheckpoints for the bots before
' the player, and both write lap times into SCORE_LIST, INIFile.BEST_TIMES and recordedScores,
' using slot 0 for the player and slot n+1 for bot n. createProjTex places one marker per call
' while isCreating is true and hands each to groundObject. getPlayersPosInRecord and the player
' lap check share RRR_Common.PLAYERS_POS, which a scored player lap sets back to 10.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

Module RRR_Checkpoints
    ''' <summary>
    ''' Used by groundObject to turn the radian result of getAngleBetweenAB into degrees for
    ''' obj.Rotation.
    ''' </summary>
    Public Const Rad2Deg As Single = 57.29578F  ' 180/pi
    Public Const Deg2Rad As Double = 0.017453292519943295  ' pi/180
    ''' <summary>
    ''' Slot 0 is written for the player in checkCheckPoint; bots write the slot equal to their
    ''' 1-based lap index in checkVehCheckpoints.
    ''' </summary>
    Public recordedScores As R3_Scores.ScoreList = New R3_Scores.ScoreList(10)
    ''' <summary>
    ''' Smallest distance seen so far between the player's vehicle and the frame at PLAYERS_POS;
    ''' getPlayersPosInRecord compares against it to decide whether to step forward or search five
    ''' frames either way.
    ''' </summary>
    Public MIN_PLAYER_DISTANCE_TO_CHECKPOINT As Single = 50
    Public vpi As Integer = -1
    ''' <summary>
    ''' Index into CarrecInOut.record of the next frame that createProjTex will place a marker on;
    ''' it only grows here and is not reset in this module.
    ''' </summary>
    Public currentTex As Integer = 0
    ''' <summary>
    ''' Gate for createProjTex; it is cleared automatically once currentTex reaches the last frame.
    ''' </summary>
    Public isCreating As Boolean = False
    ''' <summary>
    ''' Every marker that createProjTex spawned successfully, in frame order.
    ''' </summary>
    Public MARKERS As New List(Of GTA.Object)

    ''' <summary>
    ''' Exits when there are no bots or the first bot has DRAW_TRACK off, so track drawing follows
    ''' bot 0's setting alone.
    ''' </summary>
    Public Sub drawDangerous()
        If InterCom.BOTS.Count = 0 Then
            Exit Sub
        End If
        If Not InterCom.BOTS(0).DRAW_TRACK Then
            Exit Sub
        End If
        Dim myAlpha As Integer

        For Each location As Vector3 In RRR_Common.RRR_DANGEROUS_CURVES
            ' Alpha depends on camera distance: 150 or more gives 255, 50 to 150 gives distance
            ' plus 100, and under 50 gives the distance itself. For example, 120 gives 220 and 30
            ' gives 30, so points fade as the camera nears them.
            myAlpha = 255
            If location.DistanceTo(Game.CurrentCamera.Position) < 150 Then
                myAlpha = location.DistanceTo(Game.CurrentCamera.Position) + 100
            End If
            If location.DistanceTo(Game.CurrentCamera.Position) < 50 Then
                myAlpha = location.DistanceTo(Game.CurrentCamera.Position)
            End If

            If myAlpha > 255 Then
                myAlpha = 255
            End If


            If InterCom.BOTS(0).DRAW_TRACK Then
                ' Ordinary dangerous curves are drawn red with size 10.
                Native.Function.Call("DRAW_CHECKPOINT_WITH_ALPHA", New Native.Parameter() {location.X, location.Y, location.Z, 10.0, 255, 0, 0, myAlpha})
            End If
        Next
        Dim alpha As Integer
        ' Ultra-dangerous points use the same alpha rule but a larger size of 24 and a dark blue
        ' colour, so they stand out from the red ones.
        For Each location As Vector3 In RRR_Common.RRR_ULTRA_DANGEROUS_CURVES
            alpha = 255
            If location.DistanceTo(Game.CurrentCamera.Position) < 150 Then
                alpha = location.DistanceTo(Game.CurrentCamera.Position) + 100

            End If
            If location.DistanceTo(Game.CurrentCamera.Position) < 50 Then
                alpha = location.DistanceTo(Game.CurrentCamera.Position)
            End If

            If alpha > 255 Then
                alpha = 255
            End If
            If InterCom.BOTS(0).DRAW_TRACK Then
                Native.Function.Call("DRAW_CHECKPOINT_WITH_ALPHA", New Native.Parameter() {location.X, location.Y, location.Z, 24.0, 0, 30, 100, alpha})
            End If
        Next
    End Sub


   ''' <summary>
   ''' Returns Atan(A / B) in radians and ignores H. Because the division is on Singles, B = 0 gives
   ''' infinity and a result of pi/2, while A = B = 0 gives NaN.
   ''' </summary>
   Public Function getAngleBetweenAB(ByVal A As Single, ByVal B As Single, ByVal H As Single) As Single
        Return Math.Atan(A / B)
    End Function


    ''' <summary>
    ''' Tilts an object to the terrain by probing the ground at four points around it, then drops it
    ''' onto the ground. The heading (Rotation.Z) is kept, so callers set heading first.
    ''' </summary>
    Public Sub groundObject(ByVal id As Integer, ByVal obj As GTA.Object)
        Dim a As Single
        Dim b As Single
        Dim aA As Single
        Dim bB As Single
        Dim aB As Single
        Dim bA As Single
        Dim aH As Single
        Dim bH As Single
        Dim aC As Single
        Dim bC As Single
        Dim da As Single
        Dim db As Single
        Dim i As Integer

        'did not find object
        If obj = Nothing Then
            If id > 0 Then

            End If
        End If

        ' Collision stays off during the ground probes and rotation change and is switched back on
        ' at the end.
        obj.Collision = False

        'get object dimensions
        Dim dim1 As Vector3 = obj.Model.GetDimensions
        ' The probe span is the smallest of 1.5 and the model's three dimensions. For a model
        ' measuring 4 x 0.8 x 2 the span is 0.8, so each probe sits 0.4 from the centre.
        Dim height As Single = 1.5
        If dim1.X < height Then  'some signs dont track ground correct cause of height
            height = dim1.X
        End If
        If dim1.Y < height Then  'some signs dont track ground correct cause of height
            height = dim1.Y
        End If
        If dim1.Z < height Then  'some signs dont track ground correct cause of height
            height = dim1.Z
        End If

        Dim objGround As Vector3 = obj.Position.ToGround
        Dim zDim As Single = dim1.Z


        Dim objPos As Vector3 = obj.Position
        Dim objHead As Single = obj.Heading



        'correct pos
        Dim objPOSONTOP As Vector3 = objGround + New Vector3(0, 0, zDim)

        'calcs pitch from front and back,  right and left

        'left , right
        Dim left As Vector3 = objPos + GTA.Helper.HeadingToDirection(objHead - 90) * height / 2
        ' Left and right probes sit perpendicular to the heading; their ground points give the
        ' roll.
        Dim leftGround As Vector3 = left.ToGround
        Dim right As Vector3 = objPos + GTA.Helper.HeadingToDirection(objHead + 90) * height / 2
        Dim rightGround As Vector3 = (right).ToGround
        ' RIGHT_p2 has the left point's X and Y with the right point's height, so it is the
        ' right-angle corner of a triangle whose legs are the height difference and the horizontal
        ' gap.
        Dim RIGHT_p2 As Vector3 = New Vector3(leftGround.X, leftGround.Y, rightGround.Z)

        ' Back and front probes along the heading give the pitch in the same way as left and
        ' right.
        Dim back As Vector3 = objPos + GTA.Helper.HeadingToDirection(objHead - 180) * height / 2
        Dim backGround As Vector3 = back.ToGround
        Dim front As Vector3 = objPos + GTA.Helper.HeadingToDirection(objHead) * height / 2
        Dim frontGround As Vector3 = (front).ToGround
        Dim FRONT_p2 As Vector3 = New Vector3(backGround.X, backGround.Y, frontGround.Z)


        Dim invert As Single = 1
        Dim invert2 As Single = 1

        ' Swapping keeps the distances unchanged but records in invert which side is lower. Roll
        ' is negative when the right ground is below the left and positive otherwise.
        If rightGround.Z < leftGround.Z Then
            Dim temp = leftGround
            leftGround = rightGround
            rightGround = temp
            RIGHT_p2 = New Vector3(leftGround.X, leftGround.Y, rightGround.Z)
            invert = -1
        End If

        ' Likewise, invert2 becomes -1 when the front ground is lower than the back, flipping the
        ' pitch sign.
        If frontGround.Z < backGround.Z Then
            Dim temp = backGround
            backGround = frontGround
            frontGround = temp
            FRONT_p2 = New Vector3(backGround.X, backGround.Y, frontGround.Z)
            invert2 = -1
        End If


        'pitch side
        aA = leftGround.DistanceTo(RIGHT_p2)
        ' aA is the vertical leg and aB the horizontal leg, so the angle below is atan(rise /
        ' run). For example, a 0.3 rise over a 1.0 run gives about 16.7 degrees.
        bB = leftGround.DistanceTo(rightGround)
        aB = rightGround.DistanceTo(RIGHT_p2)

        'pitch width
        bA = backGround.DistanceTo(FRONT_p2)
        bH = backGround.DistanceTo(frontGround)
        aH = frontGround.DistanceTo(FRONT_p2)

        ' Pitch and roll in degrees; with flat ground the rise is 0 and both angles are 0.
        db = getAngleBetweenAB(aA, aB, bB) * Rad2Deg
        da = getAngleBetweenAB(bA, aH, bH) * Rad2Deg


        ' Pitch goes into X and roll into Y, each with its sign from the swaps above, and Z keeps
        ' the existing heading.
        obj.Rotation = New Vector3(da * invert2, db * invert, obj.Rotation.Z)
        obj.Collision = True
        If Game.isKeyPressed(System.Windows.Forms.Keys.LMenu) Then
            ' objPOSONTOP.Z - objGround.Z equals zDim, so this lands zDim / 2 above
            ' ground. A model 2 tall ends up 1 above ground while left Alt is held.
            obj.Position = New Vector3(objGround.X, objGround.Y, objGround.Z + (objPOSONTOP.Z - objGround.Z - zDim / 2))
        Else
            ' Without left Alt the object's origin is placed exactly on the ground point under its
            ' old position.
            obj.Position = objGround
        End If


    End Sub

    ''' <summary>
    ''' Places one marker per call on frame currentTex of CarrecInOut.record, so it must be called
    ''' repeatedly, for example every tick, while isCreating is true.
    ''' </summary>
    Public Sub createProjTex()

        If CarrecInOut.record.Count = 0 Then
            Exit Sub
        End If
        Dim car As CarrecInOut.CarRec = Nothing
        If Not isCreating Then
            Exit Sub
        End If
        ' Stops at the last frame, so that frame never gets a marker; each placed marker needs a
        ' following frame for its direction.
        If currentTex = CarrecInOut.record.Count - 1 Then
            isCreating = False
            Exit Sub
        End If


        ' Shows progress as "k of N" with the index before it advances.
        DrawHUD.showInfo(currentTex & " of " & CarrecInOut.record.Count, False, 5000)
        Dim currentCar As CarrecInOut.CarRec = CarrecInOut.record(currentTex)
        Dim mySpot As GTA.Object = Nothing
        Dim outOBJ As New GTA.Native.Pointer(GetType(GTA.Object))

        ' Frames with brake or handbrake input get the MARKER2 model 1.12 below the recorded
        ' height; other frames get MARKER at the ground height under the recorded position.
        If currentCar.BreakPedalPower > 0 Or currentCar.Handbrake > 0 Then
            GTA.Native.Function.Call("CREATE_OBJECT", New GTA.Native.Parameter() {GTA.Game.GenerateHash("MARKER2"), currentCar.PositionX, currentCar.PositionY, currentCar.PositionZ - 1.12, outOBJ, 0})
            mySpot = outOBJ.Value
        Else
            GTA.Native.Function.Call("CREATE_OBJECT", New GTA.Native.Parameter() {GTA.Game.GenerateHash("MARKER"), currentCar.PositionX, currentCar.PositionY, New Vector3(currentCar.PositionX, currentCar.PositionY, currentCar.PositionZ).ToGround.Z, outOBJ, 0})
            mySpot = outOBJ.Value
        End If

        If Game.Exists(mySpot) Then

            GTA.Native.Function.Call("SET_OBJECT_LIGHTS", New GTA.Native.Parameter() {mySpot, True})
            MARKERS.Add(mySpot)

            ' This always holds when reached, because of the exit for the last frame above.
            If currentTex + 1 < CarrecInOut.record.Count Then
                ' The direction comes from positions of recording 1 in game memory, not from
                ' CarrecInOut.record, pointing from the next frame back to the current one.
                Dim POS2 As Vector3 = RRR_FileData.readPosFromMemory(1, currentTex + 1)
                Dim POS1 As Vector3 = RRR_FileData.readPosFromMemory(1, currentTex)
                Dim ROT As Vector3 = Helper.DirectionToRotation(POS1 - POS2)
                GTA.Native.Function.Call("SET_OBJECT_ROTATION", New Native.Parameter() {mySpot, ROT.X, ROT.Y, ROT.Z})

                Dim headingPtr As New GTA.Native.Pointer(GetType(Single))
                ' The heading is read back after the rotation is set, then reduced by 90 degrees.
                GTA.Native.Function.Call("GET_OBJECT_HEADING", New Native.Parameter() {mySpot, headingPtr})
                GTA.Native.Function.Call("SET_OBJECT_HEADING", New Native.Parameter() {mySpot, Single.Parse(Single.Parse(headingPtr.Value) - 90.0)})
                ' Grounding runs after the heading is final because groundObject keeps Rotation.Z
                ' and replaces only pitch and roll.
                groundObject(0, mySpot)


                If currentCar.BreakPedalPower > 0 Or currentCar.Handbrake > 0 Then
                    mySpot.Position += New Vector3(0, 0, 0)
                Else
                    ' Non-brake markers are lifted 0.2 above the grounded position; brake markers
                    ' stay where groundObject put them.
                    mySpot.Position += New Vector3(0, 0, 0.2)
                End If
            End If

        Else
            DrawHUD.showInfo("~r~ERRORRRR", False, 5000)
        End If
        ' This runs even when the object failed to spawn, so a failed frame is skipped rather than
        ' retried.
        currentTex += 1
    End Sub
    ''' <summary>
    ''' Lap timing for every bot vehicle. idx2 is the 0-based bot index into the BOT_* arrays and
    ''' REC_CAR2, and idx is the 1-based slot in the lap arrays, because slot 0 belongs to the
    ''' player.
    ''' </summary>
    Public Sub checkVehCheckpoints()

        Dim idx As Integer = 1
        Dim idx2 As Integer = 0
        For Each veh In RRRBot.REC_CAR2
            Dim TS_cart As New TimeSpan(RRRBot.NEW_RRR_LIST(RRR_Common.BOT_RRR_ID(idx2)).TOTAL_TIME)
            If Game.Exists(veh) Then
                ' The checkpoint in the vehicle's own axes. A hit needs local X strictly between
                ' -20 and 20 and local Y between -10 and 0.
                Dim offS = veh.GetOffset(RRR_Common.CHECKPOINT_PT)

                Dim text = ""
                If offS.X > -20 And offS.X < 20 Then
                    If offS.Y < 0 And Math.Abs(offS.Y) < 10 Then

                        ' A crossing counts only while the state is NONE. It then becomes
                        ' INITIALIZED and returns to NONE only when local X leaves the ±20 band,
                        ' so one pass is not counted twice.
                        If RRR_Common.LAP_START_STATE(idx) = RRRBot.START_STATE.NONE Then

                            ' Crossings within 15000 of the last start are not scored but still
                            ' restart the lap below. For example, a start at 20000 followed by a
                            ' crossing at 30000 just moves the start to 30000.
                            If Common.getTimerA() - RRR_Common.LAP_START_TIME(idx) > 15000 Then

                                If RRR_Common.RACE_TYPE = RRRBot.replayRaceType.Regular Then
                                    RRR_Common.SCORE_LIST(idx) = Common.getTimerA() - RRR_Common.LAP_START_TIME(idx)


                                    Dim POS1 As Vector3 = RRR_FileData.readPosFromMemory(RRR_Common.BOT_RRR_ID(idx2), 0)
                                    Dim POS2 As Vector3 = RRR_FileData.readPosFromMemory(RRR_Common.BOT_RRR_ID(idx2), RRR_FileData.getTotalRecCount(RRR_Common.BOT_RRR_ID(idx2)) - 1)
                                    ' When the recording's first and last positions are more than
                                    ' 200 apart, the bot is flagged to reload, and reloadBot is
                                    ' called three times in a row.
                                    If POS1.DistanceTo(POS2) > 200 Then
                                        RRR_Common.BOT_SHOULD_RLD(idx2) = True
                                        RRR_CreateAndReload.reloadBot(idx2)
                                        RRR_CreateAndReload.reloadBot(idx2)
                                        RRR_CreateAndReload.reloadBot(idx2)
                                    End If
                                    For i1 As Integer = 0 To INIFile.BEST_TIMES.Length - 1
                                        ' Names are compared after trimming, and only the first
                                        ' entry whose stored time is beaten is updated before the
                                        ' loop exits.
                                        If Trim(RRR_Common.BOT_NAMES(idx2)) = Trim(INIFile.BEST_DRIVERS(i1)) Then
                                            If INIFile.BEST_TIMES(i1) > RRR_Common.SCORE_LIST(idx) Then
                                                INIFile.BEST_TIMES(i1) = RRR_Common.SCORE_LIST(idx)

                                                recordedScores.Items(idx).ScoreTime = RRR_Common.SCORE_LIST(idx)
                                                recordedScores.Items(idx).DriverName = RRR_Common.BOT_NAMES(idx2)
                                                recordedScores.Items(idx).Car = CHandlingData.getVehicleName(RRRBot.REC_CAR2(idx2))
                                                recordedScores.Items(idx).Track = RRR_Common.PATH_FILE(RRR_Common.BOT_RRR_ID(idx2))
                                                ' Seconds since the Unix epoch in UTC, rounded to
                                                ' Integer.
                                                recordedScores.Items(idx).ScoreDate = CInt((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds)

                                                DrawHUD.showInfo("Best time updated for " & RRR_Common.BOT_NAMES(idx2), False, 5000)

                                                Game.Console.Print("Best time updated for " & RRR_Common.BOT_NAMES(idx2))
                                                Exit For
                                            Else
                                                ' The single-argument TimeSpan constructor reads its
                                                ' value as 100-nanosecond ticks.
                                                Dim TS_Best As New TimeSpan(INIFile.BEST_TIMES(i1))
                                                Dim TS_bot As New TimeSpan(RRR_Common.SCORE_LIST(idx))
                                                Game.Console.Print("Bot time is lower than earlier. " & RRR_Common.BOT_NAMES(idx2) & " >> " & TS_Best.ToString & " : " + TS_bot.ToString)
                                            End If
                                        End If
                                    Next
                                ElseIf RRR_Common.RACE_TYPE = RRRBot.replayRaceType.CheckPoint Then


                                End If


                            End If
                            ' The start time and state are set on every qualifying crossing,
                            ' whether or not a lap was scored.
                            RRR_Common.LAP_START_TIME(idx) = Common.getTimerA
                            RRR_Common.LAP_START_STATE(idx) = RRRBot.START_STATE.INITIALIZED
                        End If
                    End If
                Else
                    ' Leaving the lateral band re-arms the crossing for the next pass.
                    RRR_Common.LAP_START_STATE(idx) = RRRBot.START_STATE.NONE
                End If
            End If
            idx2 += 1
            idx += 1
        Next
    End Sub

    ''' <summary>
    ''' Does nothing unless bots exist. The bots are checked first, then the player's current
    ''' vehicle is checked against the same checkpoint geometry using slot 0.
    ''' </summary>
    Public Sub checkCheckPoint()
        If RRRBot.REC_CAR2.Count = 0 Then
            Exit Sub
        End If
        checkVehCheckpoints()

        If Game.LocalPlayer.Character.isSittingInVehicle() Then
            Dim veh As Vehicle = Game.LocalPlayer.Character.CurrentVehicle
            Dim offS = veh.GetOffset(RRR_Common.CHECKPOINT_PT)

            Dim text = ""
            If offS.X > -20 And offS.X < 20 Then
                If offS.Y < 0 And Math.Abs(offS.Y) < 10 Then

                    If RRR_Common.LAP_START_STATE(0) = RRRBot.START_STATE.NONE Then


                        If RRR_Common.RACE_TYPE = RRRBot.replayRaceType.Regular Then
                            ' A player lap is scored only once a start time has been recorded,
                            ' with no 15000 minimum unlike the bots.
                            If RRR_Common.LAP_START_TIME(0) > 0 Then
                                RRR_Common.SCORE_LIST(0) = Common.getTimerA() - RRR_Common.LAP_START_TIME(0)
                                For i = 0 To INIFile.BEST_TIMES.Length - 1
                                    ' Matched exactly with no trimming. Each earlier non-matching
                                    ' entry prints "Best time not updated" before the loop reaches
                                    ' a PLAYER entry.
                                    If INIFile.BEST_DRIVERS(i) = "PLAYER" Then

                                        If INIFile.BEST_TIMES(i) > RRR_Common.SCORE_LIST(0) Then
                                            INIFile.BEST_TIMES(i) = RRR_Common.SCORE_LIST(0)
                                            ' Both outcomes reset PLAYERS_POS to 10, restarting
                                            ' getPlayersPosInRecord's search near the start of the
                                            ' recording.
                                            RRR_Common.PLAYERS_POS = 10
                                            recordedScores.Items(0).ScoreTime = RRR_Common.SCORE_LIST(0)
                                            recordedScores.Items(0).DriverName = "PLAYER"
                                            recordedScores.Items(0).Car = CHandlingData.getVehicleName(Game.LocalPlayer.Character.CurrentVehicle)
                                            recordedScores.Items(0).Track = RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT)
                                            recordedScores.Items(0).ScoreDate = CInt((Date.UtcNow - New Date(1970, 1, 1)).TotalSeconds)
                                            Game.Console.Print("Best time updated for player")

                                            Exit For
                                        Else
                                            RRR_Common.PLAYERS_POS = 10

                                            Game.Console.Print("Best time bad " & INIFile.BEST_TIMES(i) & " : " & RRR_Common.SCORE_LIST(0))
                                        End If
                                    Else
                                        Game.Console.Print("Best time not updated")

                                    End If

                                Next
                            End If
                        ElseIf RRR_Common.RACE_TYPE = RRRBot.replayRaceType.CheckPoint Then

                        End If
                        RRR_Common.LAP_START_TIME(0) = Common.getTimerA()
                        RRR_Common.LAP_START_STATE(0) = RRRBot.START_STATE.INITIALIZED
                    End If
                End If
            Else
                RRR_Common.LAP_START_STATE(0) = RRRBot.START_STATE.NONE
            End If
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the curve lists from CarrecInOut.record. When the record is empty the old lists are
    ''' left as they are, and the parameter e is not read.
    ''' </summary>
    Public Sub checkDangerousCurves(e As GTA.ParameterCollection)

        Dim i As Integer = 0

        If CarrecInOut.record.Count > 0 Then
            RRR_Common.CAM_PATH_POSITIONS.Clear()
            RRR_Common.RRR_DANGEROUS_CURVES.Clear()
            RRR_Common.RRR_ULTRA_DANGEROUS_CURVES.Clear()

            Dim lastLoc As Vector3

            With CarrecInOut.record
                Dim lookup_distance As Integer = RRR_Common.DANGEROUS_CURVE_LOOKUP_DST

                'RECORD
                lastLoc = New Vector3(0, 0, 0)
                For i = 0 To CarrecInOut.record.Count - 1
                    Dim thisLoc As Vector3 = New Vector3(.Item(i).PositionX, .Item(i).PositionY, .Item(i).PositionZ)

                    ' Frames are only examined while frame i + lookup_distance exists, so the tail
                    ' of the recording is never flagged.
                    If i + lookup_distance < CarrecInOut.record.Count Then
                        Dim preLoc As Vector3 = New Vector3(.Item(i + lookup_distance).PositionX, .Item(i + lookup_distance).PositionY, .Item(i + lookup_distance).PositionZ)
                        Dim preLoc2 As Vector3 = New Vector3(.Item(i + 3).PositionX, .Item(i + 3).PositionY, .Item(i + 3).PositionZ)
                        ' Braking or handbrake at the look-ahead frame marks that frame as
                        ' dangerous. The loop then jumps past it: with lookup_distance 20 and i =
                        ' 100, frame 120 is added and the next i is 121.
                        If .Item(i + lookup_distance).BreakPedalPower <> 0 Or .Item(i + lookup_distance).Handbrake <> 0 Then

                            RRR_Common.RRR_DANGEROUS_CURVES.Add(preLoc)
                            i += lookup_distance

                        Else
                            ' Curve detection needs frame i + 10 as well. It compares the
                            ' direction toward the frame ten ahead, with rotation Y and Z forced
                            ' to 1 and X made non-negative, against the direction toward the next
                            ' frame.
                            Dim lookup As Integer = 10
                            If .Count > i + lookup Then
                                preLoc = New Vector3(.Item(i + lookup).PositionX, .Item(i + lookup).PositionY, .Item(i + lookup).PositionZ)
                                Dim preLocN As Vector3 = New Vector3(.Item(i + 1).PositionX, .Item(i + 1).PositionY, .Item(i + 1).PositionZ)
                                Dim dirB As Vector3 = Helper.DirectionToRotation(thisLoc - preLoc)
                                dirB.Z = 1
                                dirB.Y = 1
                                dirB.X = Math.Abs(dirB.X)
                                Dim dirC As Vector3 = Helper.DirectionToRotation(thisLoc - preLocN)
                                dirC.X = dirC.X
                                Dim curveAngle As Single
                                Dim turnAngle As Single
                                curveAngle = Helper.RadianToDegree((Common.angleBetween(New Vector3(0, 0, 0), dirB)))
                                turnAngle = Helper.RadianToDegree((Common.angleBetween(dirC, dirB)))

                                ' A curve is flagged when the angle passes DANGEROUS_CURVE_ANGLE,
                                ' the turn angle exceeds 70, and the point is more than 50 from
                                ' the last curve flagged here. lastLoc starts at the origin, and
                                ' brake hits do not update it.
                                If Math.Abs(curveAngle) >= RRR_Common.DANGEROUS_CURVE_ANGLE And (lastLoc.DistanceTo(thisLoc) > 50) And turnAngle > 70 Then

                                    ' The frame ten ahead goes to the dangerous list, the current
                                    ' frame to the ultra list, and its index to
                                    ' CAM_PATH_POSITIONS.
                                    RRR_Common.RRR_DANGEROUS_CURVES.Add(preLoc)
                                    RRR_Common.RRR_ULTRA_DANGEROUS_CURVES.Add(thisLoc)
                                    RRR_Common.CAM_PATH_POSITIONS.Add(i)

                                    Dim dirV As Vector3 = thisLoc - preLoc
                                    If Math.Abs(dirV.X) >= RRR_Common.DANGEROUS_CURVE_ANGLE * 2 Then

                                    End If

                                    lastLoc = thisLoc
                                End If


                            End If


                        End If
                    End If

                Next
            End With
        End If


        If RRR_Common.RRR_DANGEROUS_CURVES.Count > 0 Then
            For i = 0 To RRR_Common.RRR_DANGEROUS_CURVES.Count - 1
            Next

        End If


    End Sub

    ''' <summary>
    ''' Moves RRR_Common.PLAYERS_POS along recording id so it follows the vehicle vh, and draws a
    ''' checkpoint at the frame it held on entry.
    ''' </summary>
    Public Sub getPlayersPosInRecord(vh As Vehicle, id As Integer)
        If Not Game.LocalPlayer.Character.isSittingInVehicle() Then
            Exit Sub
        End If


        ' Each recording id owns a 16-byte pool entry. The field at +0xC must be nonzero before
        ' the others are read, +0x4 holds the recording pointer, and +0x8 divided by 32 is taken as the
        ' frame total, so 6400 gives 200 frames.
        Dim status As Integer = MemBiter.Functions.GetInt(id * &H10 + &HC, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr)
        If status = 0 Then
            Exit Sub
        End If
        Dim currentPtr As Integer = MemBiter.Functions.GetInt(id * &H10 + &H4, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr)

        ' The "/" operator gives a Double, which is rounded to the nearest Integer on assignment.
        Dim TotFrames As Integer = MemBiter.Functions.GetInt(id * &H10 + &H8, MemBiter.Functions.getBase2() + CarrecInOut.PoolPtr) / 32

        If Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", New Native.Parameter() {id}) = True Then
            Dim POS3 As Vector3 = RRR_FileData.readPosFromMemory(id, RRR_Common.PLAYERS_POS)
            Dim veh3 As Vector3 = vh.Position
            Dim vDistnace As Single = POS3.DistanceTo(veh3)
            ' Within 15 of the tracked frame, the index advances by one and wraps to 0 after the
            ' last frame.
            If vDistnace < 15 Then
                If RRR_Common.PLAYERS_POS + 1 < TotFrames Then
                    RRR_Common.PLAYERS_POS += 1
                Else
                    RRR_Common.PLAYERS_POS = 0
                End If
                MIN_PLAYER_DISTANCE_TO_CHECKPOINT = vDistnace
                If RRRBot.REC_CAR2.Count = 0 Then

                End If

            ElseIf vDistnace >= 15 Then
                ' Farther away but closer than the best distance so far, the index advances by one
                ' without wrapping.
                If vDistnace < MIN_PLAYER_DISTANCE_TO_CHECKPOINT Then
                    MIN_PLAYER_DISTANCE_TO_CHECKPOINT = vDistnace
                    If RRR_Common.PLAYERS_POS + 1 < TotFrames Then
                        RRR_Common.PLAYERS_POS += 1
                    End If
                Else
                    ' Otherwise the frames five ahead and five behind are compared, and the index
                    ' moves five toward the closer one. For example, at index 40 with frame 45 at
                    ' 12 and frame 35 at 40, it moves to 45 and the minimum becomes 12. Equal
                    ' distances leave it unchanged, and a window past either end resets it to 0.
                    If RRR_Common.PLAYERS_POS + 5 < TotFrames And RRR_Common.PLAYERS_POS - 5 >= 0 Then
                        Dim POS1 As Vector3 = RRR_FileData.readPosFromMemory(id, RRR_Common.PLAYERS_POS + 5)
                        Dim POS2 As Vector3 = RRR_FileData.readPosFromMemory(id, RRR_Common.PLAYERS_POS - 5)
                        If POS1.DistanceTo(veh3) < POS2.DistanceTo(veh3) Then
                            MIN_PLAYER_DISTANCE_TO_CHECKPOINT = POS1.DistanceTo(veh3)
                            If RRR_Common.PLAYERS_POS + 5 < TotFrames Then
                                RRR_Common.PLAYERS_POS += 5
                            End If
                        ElseIf POS1.DistanceTo(veh3) > POS2.DistanceTo(veh3) Then
                            If RRR_Common.PLAYERS_POS - 5 >= 0 Then
                                RRR_Common.PLAYERS_POS -= 5
                            End If
                            MIN_PLAYER_DISTANCE_TO_CHECKPOINT = POS2.DistanceTo(veh3)
                        End If
                    Else
                        RRR_Common.PLAYERS_POS = 0
                    End If

                End If

            End If
            ' Drawn at the frame looked up before this call's update, with size 2.3 in light blue.
            Native.Function.Call("DRAW_CHECKPOINT", New Native.Parameter() {POS3.X, POS3.Y, POS3.Z, 2.3, 100, 170, 255})

        End If
    End Sub
    ''' <summary>
    ''' Reports whether bot ID is near a dangerous curve. It returns false for an out-of-range ID,
    ''' when the feature is disabled, or when no curves exist.
    ''' </summary>
    Public Function botIsInDangerZone(ID As Integer) As Boolean
        If RRR_Common.BOT_CHECKPOINT_PT.Count <= ID Or RRRBot.REC_CAR2.Count <= ID Then
            Return False
        End If
        If RRR_Common.AI_DISABLE_DANGEROUS_CURVES Then
            Return False
        End If
        Dim vh As Vehicle = RRRBot.REC_CAR2(ID)
        Dim idx As Integer = 0
        If RRR_Common.BOT_CURRENT_DNGR_ZONE(ID) + 1 >= RRR_Common.BOT_CURRENT_DNGR_ZONE.Count Then
            RRR_Common.BOT_CURRENT_DNGR_ZONE(ID) = 0
        End If

        If RRR_Common.RRR_DANGEROUS_CURVES.Count = 0 Then
            Return False
        End If
        ' The zone index is reset on every call, so the assignment above only matters if the curve
        ' list is empty.
        RRR_Common.BOT_CURRENT_DNGR_ZONE(ID) = 0
        For Each loc As Vector3 In RRR_Common.RRR_DANGEROUS_CURVES

            ' The look-ahead grows with speed: at a Speed of 30 a curve within 60 counts, and a
            ' stopped bot matches nothing.
            If loc.DistanceTo(vh.Position) < vh.Speed * 2 Then
                Dim offSet As Vector3 = vh.GetOffset(loc)
                ' The curve must not be exactly level with the vehicle on its local Y axis, and
                ' must be less than 5 above it in local Z.
                If offSet.Y <> 0 And vh.GetOffset(loc).Z < 5 Then
                    If RRR_Common.RACE_TYPE = RRRBot.replayRaceType.CheckPoint Then

                        ' In checkpoint races a curve counts only if its index differs from the
                        ' bot's last one. The bot's score slot, ID + 1, is then incremented; a
                        ' repeat of the same curve keeps searching and may end in false.
                        If idx <> RRR_Common.BOT_CHECKPOINT_PT(ID) Then

                            RRR_Common.BOT_CHECKPOINT_PT(ID) = idx
                            RRR_Common.SCORE_LIST(ID + 1) += 1
                            Return True
                        End If
                    Else
                        ' In other race types the first qualifying curve's index is stored and
                        ' true is returned at once.
                        RRR_Common.BOT_CURRENT_DNGR_ZONE(ID) = idx


                        If RRR_Common.BOT_CURRENT_DNGR_ZONE(ID) + 1 < RRR_Common.BOT_CURRENT_DNGR_ZONE.Count Then

                        End If
                        Return True
                    End If
                End If
            End If
            idx += 1
        Next
        Return False
    End Function

End Module
