' Runs replay racers. On each call, watchBots goes through the vehicles in REC_CAR2 and keeps each
' bot's point index in step with its car recording. It also respawns or reloads bots that drown,
' die or flip, and lowers playback speed for braking flags, sharp turns, wheel friction and danger
' zones, restoring it once a timer has passed. watchBotCollision goes through the same vehicles to
' slow a bot that is about to run into the player's car or another bot. Both depend on a vehicle's
' position in REC_CAR2 matching the driver index of the per-driver lists they read. ExtendedRRR
' holds a set of same-named per-driver lists for one recording, NEW_RRR_LIST holds those records
' for getBotRecord to find through BOT_RRR_ID, and the module's clear empties all of it.
Imports MemBiter.Functions

Module RRRBot
    Public IS_CLEARED As Boolean = False
    Public IS_LOOPED As Boolean = False
    Public IS_PAUSED As Boolean = False
    ''' <summary>
    ''' The bot vehicles that watchBots and watchBotCollision loop over. A vehicle's position in
    ''' this collection is the driver index x used for BOT_RRR_ID, BOT_AI and the other per-driver
    ''' lists.
    ''' </summary>
    Public REC_CAR2 As New System.Collections.ObjectModel.Collection(Of GTA.Vehicle)
    Public BOT_CURRENT_POS As New System.Collections.ObjectModel.Collection(Of GTA.Vector3)
    Public REC_TIMER As Integer = 0
    Public REC_PLAYBACK As Boolean = False
    Public REC_PLAYING As Single = 0
    Public POLE_POSITIONS As New System.Collections.ObjectModel.Collection(Of GTA.Vector3)
    Public CELL_SIZEX As Single = 8
    Public CELL_SIZEY As Single = 10
    Public CAM_SEL_PATH_POS As Integer = 0
    Public LASTD As Integer = 0
    Public EDITING_ON As Boolean = False

    ''' <summary>
    ''' LAP_START_STATE stores one of these for each driver, and loadDriverSlots starts every slot
    ''' at NONE.
    ''' </summary>
    Public Enum START_STATE
        NONE = 0 'Nothing set
        INITIALIZED = 1 'Recording Started
        FINISHED = 2 'Recording ended. When we reach the end, a race is considered finished.
    End Enum
    Public Enum replayRaceType
        Regular
        CheckPoint
        LastManStand
    End Enum
    ''' <summary>
    ''' One flag per driver index, shared by all ExtendedRRR records. It becomes True when a bot's
    ''' playback is switched to AI after a player hit. The look-ahead speed control in watchBots
    ''' only runs while the flag is True. Nothing in this module sets it back to False; only the
    ''' module's clear empties the list.
    ''' </summary>
    Public BOT_AI As New List(Of Boolean)
    ''' <summary>
    ''' Pairs a BotThoughts value with a free-text detail. The watchers change both fields on the
    ''' existing instance in place and never replace the object in the list.
    ''' </summary>
    Public Class BotMind
        Public mindset As BotThoughts
        Public mindval As String = ""
        Sub New(ByVal mSet As BotThoughts, ByVal mVal As String)
            mindset = mSet
            mindval = mVal
        End Sub
    End Class

    ''' <summary>
    ''' The per-driver state for one recording, kept as parallel lists of equal length. Entry x of
    ''' every list belongs to driver x.
    ''' </summary>
    Public Class ExtendedRRR
        Public CREATED_BOTS As Integer = 0
        Public START_CAR_ARRAY_OFFSET As Integer = 0
        Public END_CAR_ARRAY_OFFSET As Integer = 0
        Public PLAYBACK_SPEED As Single = 1.0
        Public RRR_DANGEROUS_CURVES As New List(Of GTA.Vector3)
        Public RRR_ULTRA_DANGEROUS_CURVES As New List(Of GTA.Vector3)
        Public BOT_CURRENT_DNGR_ZONE As New List(Of Integer)
        Public BOT_TIMER As New List(Of Integer)
        Public BOT_STATE As New List(Of BotState)
        Public BOT_CURRENT_PT As New List(Of Integer)
        Public BOT_SHOULD_RLD As New List(Of Boolean)
        Public BOT_MAX_SPEED As New List(Of Integer)
        Public BOT_CURRENT_POS As New List(Of GTA.Vector3)
        Public SHOULD_SKIP As New List(Of Boolean)

        Public SCORE_LIST As New List(Of Integer)

        Public LAP_START_TIME As New List(Of Integer)
        Public LAP_START_STATE As New List(Of START_STATE)
        Public BOT_CHECKPOINT_PT As New List(Of Integer)
        Public BOT_CURRENT_THOUGHTS As New List(Of BotMind)

        Public AI_CAR_MODELS As New List(Of Integer)
        Public BOT_CAR_COMPONENTS As New List(Of String)
        Public BOT_CAR_COLORS As New List(Of GTA.Vector4)
        Public BOT_PED_COMPONENTS As New List(Of String)
        Public BOT_PED_TEXTURES As New List(Of Integer)
        Public BOT_NAMES As New List(Of String)
        Public BOT_MODELS As New List(Of String)
        Public CAM_OFFSETS As New List(Of GTA.Vector3)
        Public CAM_OFFSETS_2 As New List(Of GTA.Vector3)
        Public BOT_MULTIPLIERS As New List(Of Integer)
        Public TOTAL_TIME As Integer = 0
        ''' <summary>
        ''' Empties every list so that loadDriverSlots can rebuild them all to the same length.
        ''' CREATED_BOTS, PLAYBACK_SPEED and TOTAL_TIME keep their values here; the module's clear
        ''' resets CREATED_BOTS itself.
        ''' </summary>
        Public Sub clear()
            START_CAR_ARRAY_OFFSET = 0
            END_CAR_ARRAY_OFFSET = 0
            RRR_CreateAndReload.is_Mixed_Rec = False
            RRR_DANGEROUS_CURVES.Clear()
            RRR_ULTRA_DANGEROUS_CURVES.Clear()
            BOT_TIMER.Clear()
            BOT_STATE.Clear()
            BOT_CURRENT_PT.Clear()
            ' RRR_CreateAndReload.is_Mixed_Rec is shared, so clearing one instance resets it for
            ' all of them. BOT_AI, also shared, is emptied by the module's clear only.
            BOT_SHOULD_RLD.Clear()
            BOT_MAX_SPEED.Clear()
            BOT_CURRENT_POS.Clear()
            SHOULD_SKIP.Clear()
            SCORE_LIST.Clear()
            LAP_START_TIME.Clear()
            LAP_START_STATE.Clear()
            BOT_CHECKPOINT_PT.Clear()
            BOT_CURRENT_DNGR_ZONE.Clear()
            BOT_CURRENT_THOUGHTS.Clear()
            BOT_NAMES.Clear()
            BOT_MODELS.Clear()
            CAM_OFFSETS.Clear()
            CAM_OFFSETS_2.Clear()
            AI_CAR_MODELS.Clear()
            BOT_CAR_COMPONENTS.Clear()
            BOT_CAR_COLORS.Clear()
            BOT_PED_COMPONENTS.Clear()
            BOT_PED_TEXTURES.Clear()
            BOT_MULTIPLIERS.Clear()
            BOT_CURRENT_THOUGHTS.Clear()
        End Sub
        ''' <summary>
        ''' 0 To MAX_DRIVERS is inclusive, so each list gets MAX_DRIVERS + 1 entries. The lists are
        ''' parallel and indexed by the same driver number. The shared BOT_AI list is only grown to
        ''' that length, so the running bots keep their flags.
        ''' </summary>
        Public Sub loadDriverSlots()
            ' Clearing first makes each list start from zero, so after the loop index x in any
            ' list refers to driver x.
            clear()
            For x As Integer = 0 To MAX_DRIVERS
                BOT_TIMER.Add(0)
                BOT_STATE.Add(BotState.Dead)
                BOT_CURRENT_PT.Add(0)
                If BOT_AI.Count <= x Then BOT_AI.Add(False)
                BOT_SHOULD_RLD.Add(False)
                BOT_MAX_SPEED.Add(100)
                BOT_CURRENT_POS.Add(New GTA.Vector3(0, 0, 0))
                SHOULD_SKIP.Add(False)
                SCORE_LIST.Add(0)
                LAP_START_STATE.Add(START_STATE.NONE)
                LAP_START_TIME.Add(0)
                BOT_CHECKPOINT_PT.Add(0)
                BOT_CURRENT_DNGR_ZONE.Add(0)
                BOT_CURRENT_THOUGHTS.Add(New BotMind(BotThoughts.NotInitialized, ""))
                BOT_NAMES.Add("")
                BOT_MODELS.Add(GTA.Game.GenerateHash("IG_JACOB"))
                CAM_OFFSETS.Add(New GTA.Vector3(0, 0, 0))
                BOT_CAR_COMPONENTS.Add("")
                BOT_CAR_COLORS.Add(New GTA.Vector4(0, 0, 0, 0))
                BOT_PED_COMPONENTS.Add("")
                BOT_PED_TEXTURES.Add(1)
                CAM_OFFSETS_2.Add(New GTA.Vector3(0, 0, 0))
                ' Multipliers act as percentages: each playback speed is set as a fix value / 100
                ' * multiplier. So 100 leaves the fix unchanged, and 50 with a fix of 80 gives 40.
                BOT_MULTIPLIERS.Add(100)
                AI_CAR_MODELS.Add(0)
            Next
        End Sub
        ''' <summary>
        ''' Every new record gets its full set of driver slots right away, so indexing by driver
        ''' number is valid as soon as it exists.
        ''' </summary>
        Sub New()
            loadDriverSlots()
        End Sub
    End Class

    ''' <summary>
    ''' Reads the integer stored 20 bytes past getBase2() + CarrecInOut.PoolPtr. It then writes five
    ''' bytes, each set to 1, starting at offset 0 of the address that integer holds.
    ''' </summary>
    Sub setBytes()
        Dim val1 = GetInt(20, getBase2() + CarrecInOut.PoolPtr)
        MemBiter.Functions.SetBytes(0, val1, New SByte() {1, 1, 1, 1, 1}, 5)
    End Sub

    ''' <summary>
    ''' Returns at once if WATCH_COLLISION is False or AI_DISABLE_HIT_CHECK is True. x counts every
    ''' vehicle in REC_CAR2, missing ones included, so it stays aligned with the per-driver lists.
    ''' </summary>
    Sub watchBotCollision()
        If WATCH_COLLISION = False Then Exit Sub
        If AI_DISABLE_HIT_CHECK = True Then Exit Sub

        Dim x As Integer = 0
        For Each val As GTA.Vehicle In REC_CAR2
            If GTA.Game.Exists(val) Then
                ' The player test requires all of the following. The distance must be below the
                ' bot's own speed, so a bot at speed 30 looks 30 units ahead. The speeds must
                ' differ by more than 10. The player's car must be ahead in the bot's local frame
                ' (Y > 0) and within 2 units to either side.
                If GTA.Game.LocalPlayer.Character.isSittingInVehicle Then
                    If val.Position.DistanceTo(GTA.Game.LocalPlayer.Character.Position) < val.Speed _
                        AndAlso GTA.Game.LocalPlayer.Character.isSittingInVehicle AndAlso Math.Abs(GTA.Game.LocalPlayer.Character.CurrentVehicle.Speed - val.Speed) > 10 _
                        AndAlso val.GetOffset(GTA.Game.LocalPlayer.Character.CurrentVehicle.Position).Y > 0 _
                        And Math.Abs(val.GetOffset(GTA.Game.LocalPlayer.Character.CurrentVehicle.Position).X) < 2 Then
                        ' If the player's car is off its wheels, this bot is skipped entirely this
                        ' call, including the bot-to-bot check.
                        If GTA.Game.LocalPlayer.Character.CurrentVehicle.isOnAllWheels = False Then GoTo NextBot
                        BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.PotentialCrashWithPlayer
                        BOT_CURRENT_THOUGHTS(x).mindval = ""
                        ' Slows the bot and sets its timer 1000 ahead on getTimerA's clock.
                        ' watchBots restores full speed only after BOT_TIMER has fallen below
                        ' getTimerA().
                        GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, SPEED_FIX_POSSIBLE_CRASH / 100 * BOT_MULTIPLIERS(x))
                        BOT_TIMER(x) = getTimerA() + 1000
                        BOT_STATE(x) = 100
                        ' After a player threat, the bot-to-bot check is skipped for this vehicle.
                        GoTo NextBot
                    End If
                End If
                ' The inner loop also visits val itself. The bot never matches itself, because a
                ' speed difference of 0 fails the "greater than 10" test.
                For Each val2 In REC_CAR2
                    If val.Position.DistanceTo(val2.Position) < val.Speed And val.Speed > 20 AndAlso Math.Abs(val.Speed - val2.Speed) > 10 AndAlso Math.Abs(val.GetOffset(val2.Position).X) < 2 _
                        AndAlso val.GetOffset(val2.Position).Y > 0 Then
                        ' A bot already slowing for a curve keeps its curve thoughts and speed;
                        ' leaving the loop here changes nothing.
                        If BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.EnteredDangerousCurve Or BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.ThinksDangerousCurveIsAhead Then Exit For
                        If val.GetOffset(val2.Position).Y > 0 Then
                            GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, SPEED_FIX_POSSIBLE_CRASH / 100 * BOT_MULTIPLIERS(x))
                            BOT_TIMER(x) = getTimerA() + 1000
                            BOT_STATE(x) = 100
                        End If
                        BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.PotentialCrashWithAI
                        BOT_CURRENT_THOUGHTS(x).mindval = ""
                        Exit For
                    End If
                Next
NextBot:
            End If
            ' x grows for every entry, present or not, so x keeps matching the REC_CAR2 position.
            x += 1
        Next
    End Sub
    ''' <summary>
    ''' Labels written into BOT_CURRENT_THOUGHTS together with a detail string. Among the shown
    ''' code, only the curve test in watchBotCollision reads them back to make a decision.
    ''' </summary>
    Public Enum BotThoughts
        NotInitialized = -1
        IsDead = 0
        isRespawning = 1
        ThinksDangerousCurveIsAhead = 2
        PotentialCrashWithPlayer = 3
        PotentialCrashWithAI = 4
        EnteredDangerousCurve = 5
        TryingToSlowDown = 6
        NoticedBreakFlag = 7
        isReloading = 8
        isPlaying = 12
        HighWheelFriction = 9
        justReloaded = 10
        hitByPlayer = 11
        PedaltoTheMetal = 13
    End Enum
    ''' <summary>
    ''' botCheckExistance returns None, Dead, Drowning, Stuck or Lost, never Skipping.
    ''' </summary>
    Public Enum BotState
        None = 0
        Dead = 1
        Drowning = 2
        Lost = 3
        Skipping = 4
        Stuck = 12
    End Enum
    ''' <summary>
    ''' A missing vehicle returns None, the same result as a healthy one, so callers check that the
    ''' vehicle exists first, as watchBots does. The water test comes before the upside-down test,
    ''' so an overturned car in water reports Drowning. A car with no driver ped reports Lost.
    ''' </summary>
    Function botCheckExistance(ByVal veh As GTA.Vehicle) As BotState
        If GTA.Game.Exists(veh) Then
            If GTA.Native.Function.Call(Of Boolean)("IS_CAR_IN_WATER", veh) Then Return BotState.Drowning
            If GTA.Native.Function.Call(Of Boolean)("IS_CAR_UPSIDEDOWN", veh) Then Return BotState.Stuck
            Dim driver As GTA.Ped = veh.GetPedOnSeat(GTA.VehicleSeat.Driver)
            If GTA.Game.Exists(driver) Then
                ' Applied on every check that finds a driver, telling the driver not to climb out
                ' of an overturned car.
                GTA.Native.Function.Call("SET_CHAR_GET_OUT_UPSIDE_DOWN_CAR", driver, False)
                If driver.isInWater Then Return BotState.Drowning
                If driver.isDead Then Return BotState.Dead
                Return BotState.None
            Else
                Return BotState.Lost
            End If
        End If
        Return BotState.None
    End Function
    ''' <summary>
    ''' Returns without doing anything while is_loading_new_bot is set. For each existing vehicle it
    ''' applies wheel friction, checks the recording, and deals with skip, respawn or reload. It
    ''' then moves the bot's point index along the recording and chooses a playback speed.
    ''' </summary>
    Sub watchBots()
        Dim x As Integer = 0
        If is_loading_new_bot Then Exit Sub
        For Each val As GTA.Vehicle In REC_CAR2
            If GTA.Game.Exists(val) Then
                Dim botID = BOT_RRR_ID(x)
                Dim vehAddr As GTA.base.iAddressableObject = val
                With val
                    ' Wheels 0 and 2 get the front value and wheels 1 and 3 the rear value, all
                    ' taken from BOTS(0), so every car bot gets the same friction. This is applied
                    ' before any later check can skip the bot.
                    If .Model.isCar Then
                        SetFloat(CVehicle.EntityOffset.Wheel0Friction, vehAddr.MemoryAddress, InterCom.BOTS(0).FRICTION_FRONT_FIX)
                        SetFloat(CVehicle.EntityOffset.Wheel1Friction, vehAddr.MemoryAddress, InterCom.BOTS(0).FRICTION_REAR_FIX)
                        SetFloat(CVehicle.EntityOffset.Wheel2Friction, vehAddr.MemoryAddress, InterCom.BOTS(0).FRICTION_FRONT_FIX)
                        SetFloat(CVehicle.EntityOffset.Wheel3Friction, vehAddr.MemoryAddress, InterCom.BOTS(0).FRICTION_REAR_FIX)
                    End If
                End With
                ' A recording id of 0 counts as an error: a message is shown and the bot is
                ' skipped.
                If botID = 0 Then
                    showInfo("Fatal error", False, 5000) : GoTo NextBot
                End If
                If GTA.Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", BOT_RRR_ID(x)) = False Then
                    showInfo("Rec is not loaded", False, 5000) : GoTo NextBot
                End If
                Dim carstate = botCheckExistance(val)
                ' SHOULD_SKIP takes priority over the car state; skipIt receives the bot's current
                ' point index.
                If SHOULD_SKIP(x) = True Then
                    skipIt(x, BOT_CURRENT_PT(x))
                Else
                    ' For drowning, the point index is reset, the rotation is restored from the
                    ' recording, the driver is healed, and reloadBot runs immediately.
                    If carstate = BotState.Drowning Then
                        BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.isRespawning
                        BOT_CURRENT_THOUGHTS(x).mindval = "Drowning"
                        BOT_CURRENT_PT(x) = 0
                        val.EngineRunning = True
                        val.Rotation = New GTA.Vector3(0, 0, 0)
                        updateVehicleRotationWithMatrix(val, BOT_RRR_ID(x))
                        BOT_SHOULD_RLD(x) = True
                        Dim bot As GTA.Ped = val.GetPedOnSeat(GTA.VehicleSeat.Driver)
                        If bot IsNot Nothing AndAlso GTA.Game.Exists(val) Then
                            bot.Health = 1000
                        End If
                        reloadBot(x)
                    ElseIf carstate = BotState.Dead Then
                        BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.IsDead
                        BOT_CURRENT_THOUGHTS(x).mindval = "Dead"
                        BOT_CURRENT_PT(x) = 0
                        val.EngineRunning = True
                        updateVehicleRotationWithMatrix(val, BOT_RRR_ID(x))
                        BOT_SHOULD_RLD(x) = True
                    ElseIf carstate = BotState.Stuck Then
                        BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.isRespawning
                        BOT_CURRENT_THOUGHTS(x).mindval = "Stuck"
                        BOT_CURRENT_PT(x) = 0
                        val.EngineRunning = True
                        BOT_SHOULD_RLD(x) = True
                        Dim bot As GTA.Ped = val.GetPedOnSeat(GTA.VehicleSeat.Driver)
                        If (bot IsNot Nothing) Then
                            If GTA.Game.Exists(val) Then
                                bot.Health = 1000
                            End If
                        End If
                    Else
                        If BOT_SHOULD_RLD(x) = True Then
                            reloadBot(x)
                        Else
                            Dim bot As GTA.Ped = val.GetPedOnSeat(GTA.VehicleSeat.Driver)
                            If bot Is Nothing Then GoTo NextBot
                            If Not GTA.Game.Exists(bot) Then GoTo NextBot
                            ' If an AI bot's playback has stopped, the bot is flagged so that the
                            ' next call reloads it.
                            If GTA.Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", val, BOT_RRR_ID(x)) = False _
                                And BOT_AI(x) = True Then
                                BOT_SHOULD_RLD(x) = True
                                GoTo NextBot
                            End If
                            If BOT_RRR_ID(x) > 0 Then
                                ' A player hit is counted only when the player's car is within 2
                                ' units, the bot's LastCollidedEntity equals the player's vehicle
                                ' address, and its HasCollidedWithAnything byte is non-zero.
                                If val.Position.DistanceTo(GTA.Game.LocalPlayer.Character.Position) < 2 AndAlso GTA.Game.LocalPlayer.Character.isSittingInVehicle Then
                                    If GTA.Game.LocalPlayer.Character.Position.DistanceTo(val.Position) < 10 Then
                                        Dim playerCarAddr As GTA.base.iAddressableObject = GTA.Game.LocalPlayer.Character.CurrentVehicle
                                        Dim lastCollidedCar As Integer = GetInt(CEntity.EntityOffset.LastCollidedEntity, vehAddr.MemoryAddress)
                                        Dim playerCarAddress As Integer = playerCarAddr.MemoryAddress
                                        Dim hasCollided As Boolean = GetByte(CEntity.EntityOffset.HasCollidedWithAnything, vehAddr.MemoryAddress)
                                        ' On a hit, playback is handed to AI and BOT_AI(x) is set,
                                        ' so from then on this bot goes through the look-ahead
                                        ' slow-downs below.
                                        If lastCollidedCar = playerCarAddress And hasCollided Then

                                            BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.hitByPlayer
                                            BOT_CURRENT_THOUGHTS(x).mindval = ""


                                            GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, RRR_SPEED_FIX / 100 * BOT_MULTIPLIERS(x))
                                            GTA.Native.Function.Call("CHANGE_PLAYBACK_TO_USE_AI", val)
                                            BOT_AI(x) = True

                                            GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, RRR_SPEED_FIX / 100 * BOT_MULTIPLIERS(x))
                                            BOT_TIMER(x) = getTimerA() + 1000
                                            BOT_STATE(x) = RRR_SPEED_FIX
                                            BOT_AI(x) = True
                                        End If
                                    End If
                                End If
                            End If
                            ' The total number of points in the bot's recording. It is the upper
                            ' limit for every point index read below.
                            Dim botCountIncFile = getTotalRecCount(botID)
                            ' tempNextBreakPoint stays 0, so the test below reduces to this:
                            ' (BOT_STATE is 0 and the index is past point 50) or the index is the
                            ' last point.
                            Dim tempNextBreakPoint As Single = 0

                            If BOT_CURRENT_PT(x) < botCountIncFile Then
                                Dim curPos = readPosFromMemory(botID, BOT_CURRENT_PT(x))
                                BOT_CURRENT_POS(x) = curPos
                                ' Example with a 400-point recording: at index 399 an AI bot is
                                ' flagged for reload and skipped. A bot that is not AI gets no
                                ' change to its reload flag here.
                                If (tempNextBreakPoint = 0 And BOT_STATE(x) = 0 _
                                    And BOT_CURRENT_PT(x) > 50) _
                                    Or (BOT_CURRENT_PT(x) = botCountIncFile - 1 And tempNextBreakPoint = 0) Then
                                    If BOT_AI(x) Then
                                        BOT_SHOULD_RLD(x) = True
                                        GoTo NextBot
                                    End If
                                Else
                                    BOT_SHOULD_RLD(x) = False
                                End If
                                Dim CanCont As Boolean = True
                                Dim PosCheckForVeh = val.GetOffset(curPos)
                                ' If the stored point lies less than 5 units ahead of the car, the
                                ' bot has reached it, so the index advances by one.
                                If val.GetOffset(curPos).Y < 5 And PosCheckForVeh.Y > 0 Then
                                    BOT_CURRENT_PT(x) += 1
                                    cPos = curPos
                                Else
                                    ' Otherwise it searches forward through 10 + tickCount / 100
                                    ' points. With tickCount 500 that gives points 0 to 15 ahead.
                                    ' The search is skipped near the end of the recording.
                                    If BOT_CURRENT_PT(x) + 10 + tickCount / 100 < botCountIncFile Then
                                        For pos = 0 To 10 + tickCount / 100
                                            Dim rPos = readPosFromMemory(botID, BOT_CURRENT_PT(x) + pos)
                                            Dim PosCheck = val.GetOffset(rPos)
                                            ' A candidate must lie ahead, within 20 units in local
                                            ' Y, and within 20 units in 2D. The first match moves
                                            ' the index forward by pos and ends the search; if
                                            ' nothing matches, the index stays as it is.
                                            If PosCheck.Y <= 20 And PosCheck.Y > 0 Then
                                                CanCont = True
                                            Else : CanCont = False
                                            End If
                                            If rPos.DistanceTo2D(val.Position) <= 20 And CanCont Then
                                                BOT_CURRENT_PT(x) += pos : cPos = curPos : GoTo SetRL
                                            End If
                                        Next
                                    End If
                                End If
SetRL:
                                ' The look-ahead distance in points depends on speed. Below 50 it
                                ' is 10, between 50 and 80 it is 30, and above 80 it is 50. A
                                ' speed of exactly 50 or exactly 80 matches neither range and
                                ' keeps 10, so a speed of 65 looks 30 points ahead.
                                Dim INC_COUNT = 10
                                If val.Speed < 50 Then INC_COUNT = 10
                                If val.Speed > 50 And val.Speed < 80 Then INC_COUNT = 30
                                If val.Speed > 80 Then INC_COUNT = 50
                                ' Only AI bots run this, and only when the look-ahead point still
                                ' lies inside the recording.
                                If BOT_CURRENT_PT(x) + INC_COUNT < botCountIncFile And BOT_AI(x) Then
                                    Dim frictionAmount As Single = GetFloat(CVehicle.EntityOffset.CurrentFrictionAmount, vehAddr.MemoryAddress)
                                    Dim cPosAhead = readPosFromMemory(botID, BOT_CURRENT_PT(x) + INC_COUNT)
                                    Dim PosCheckForDangerousCurveCheck = val.GetOffset(cPosAhead)
                                    Dim nextBreak = readBreakFromMemory(botID, BOT_CURRENT_PT(x) + INC_COUNT)
                                    Dim inDngr = botIsInDangerZone(x)
                                    ' Any one of these slows an AI bot: a braking flag at the
                                    ' look-ahead point, frictionAmount above 0.25, the
                                    ' look-ahead point more than 10 units to the side, or a danger
                                    ' zone.
                                    If nextBreak > 0 Or frictionAmount > 0.25 Or Math.Abs(PosCheckForDangerousCurveCheck.X) > 10 Or inDngr Then
                                        ' In a danger zone, the curve-ahead speed is applied for
                                        ' 2000. If the look-ahead point is also more than 45 units
                                        ' to the side, the 45-degree-curve speed for 3000 replaces
                                        ' it. The last SET_PLAYBACK_SPEED call made during this
                                        ' call is the one that stays in effect.
                                        If inDngr = True Then
                                            BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.ThinksDangerousCurveIsAhead
                                            BOT_CURRENT_THOUGHTS(x).mindval = BOT_CURRENT_DNGR_ZONE(x)
                                            GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, SPEED_FIX_45_DEGREE_CURVE_AHEAD / 100 * BOT_MULTIPLIERS(x))
                                            BOT_TIMER(x) = getTimerA() + 2000
                                            BOT_STATE(x) = 1
                                            If Math.Abs(PosCheckForDangerousCurveCheck.X) > 45 Then
                                                GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, SPEED_FIX_45_DEGREE_CURVE / 100 * BOT_MULTIPLIERS(x))
                                                BOT_TIMER(x) = getTimerA() + 3000
                                                BOT_STATE(x) = 1
                                                BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.EnteredDangerousCurve
                                                BOT_CURRENT_THOUGHTS(x).mindval = BOT_CURRENT_DNGR_ZONE(x) & " @ " & BOT_CURRENT_PT(x)
                                            End If
                                        Else
                                            ' Outside a zone, the speed chooses the slow-down:
                                            ' below 40 it also needs a sideways offset over 20;
                                            ' above 40 it always applies. At exactly 40, neither
                                            ' applies. Example: speed 30, offset 50, friction 0.1
                                            ' takes the below-speed rate, then the over-45 rule
                                            ' replaces it.
                                            If val.Speed < 40 And Math.Abs(PosCheckForDangerousCurveCheck.X) > 20 Then
                                                GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, SPEED_FIX_ANYTHING_HAPPENS_BELOW_SPEED / 100 * BOT_MULTIPLIERS(x))
                                                BOT_TIMER(x) = getTimerA() + 2000
                                                BOT_STATE(x) = 1
                                                BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.TryingToSlowDown
                                                BOT_CURRENT_THOUGHTS(x).mindval = BOT_CURRENT_DNGR_ZONE(x) & " @ " & BOT_CURRENT_PT(x)
                                            ElseIf val.Speed > 40 Then
                                                GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, SPEED_FIX_ANYTHING_HAPPENS_ABOVE_SPEED / 100 * BOT_MULTIPLIERS(x))
                                                BOT_TIMER(x) = getTimerA() + 3000
                                                BOT_STATE(x) = 1
                                                BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.TryingToSlowDown
                                                BOT_CURRENT_THOUGHTS(x).mindval = BOT_CURRENT_DNGR_ZONE(x) & " @ " & BOT_CURRENT_PT(x)
                                            End If
                                            If Math.Abs(PosCheckForDangerousCurveCheck.X) > 45 Then
                                                GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, SPEED_FIX_45_DEGREE_CURVE / 100 * BOT_MULTIPLIERS(x))
                                                BOT_TIMER(x) = getTimerA() + 3000
                                                BOT_STATE(x) = 1
                                                BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.EnteredDangerousCurve
                                                BOT_CURRENT_THOUGHTS(x).mindval = BOT_CURRENT_DNGR_ZONE(x)
                                            End If
                                            ' frictionAmount also triggers the high-friction
                                            ' slow-down at a lower limit (0.2). Because this check
                                            ' comes last, it overrides the curve speeds.
                                            If frictionAmount > 0.2 Then
                                                GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, SPEED_FIX_ANY_HIGH_FRICTION / 100 * BOT_MULTIPLIERS(x))
                                                BOT_TIMER(x) = getTimerA() + 2000
                                                BOT_STATE(x) = 1
                                                BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.HighWheelFriction
                                                BOT_CURRENT_THOUGHTS(x).mindval = val.Speed * 3.6
                                            End If

                                        End If
                                    End If
                                End If
                                ' This runs after the look-ahead block, so a braking flag at the
                                ' current point overrides any look-ahead speed. Full speed returns
                                ' only when there is no such flag and BOT_TIMER has passed.
                                ' Example: RRR_SPEED_FIX / 100 * 80 gives 80% of the fix.
                                If BOT_AI(x) Then
                                    If readBreakFromMemory(botID, BOT_CURRENT_PT(x)) > 0 And val.Speed > 30 Then
                                        GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, RRR_BREAK_FIX / 100 * BOT_MULTIPLIERS(x))
                                        BOT_TIMER(x) = getTimerA() + 3000
                                        BOT_STATE(x) = 1
                                    Else
                                        If BOT_TIMER(x) < getTimerA() And BOT_STATE(x) >= 0 Then
                                            BOT_STATE(x) = 233
                                            GTA.Native.Function.Call("SET_PLAYBACK_SPEED", val, RRR_SPEED_FIX / 100 * BOT_MULTIPLIERS(x))
                                            BOT_CURRENT_THOUGHTS(x).mindset = BotThoughts.PedaltoTheMetal
                                            BOT_CURRENT_THOUGHTS(x).mindval = BOT_CURRENT_PT(x) & " (" & RRR_SPEED_FIX / 100 * BOT_MULTIPLIERS(x) & ")MAX"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
' Reached for every vehicle, including skipped ones, so x moves forward once per REC_CAR2 entry.
NextBot:
            x += 1
        Next
    End Sub
    ''' <summary>
    ''' Each call appends fifty-one new records (indexed by slot, 1 to 50), each with its own full
    ''' set of driver slots.
    ''' </summary>
    Sub addRRR(ByVal ID As Integer)
        ' Nothing is removed first, so a second call without clear leaves 102 records.
        For x = 0 To 50
            NEW_RRR_LIST.Add(New ExtendedRRR())
        Next
    End Sub
    Sub removeRRR(ByVal ID As Integer)

    End Sub

    ''' <summary>
    ''' Indexed by BOT_RRR_ID values; see getBotRecord.
    ''' </summary>
    Public NEW_RRR_LIST As New List(Of ExtendedRRR)
    ''' <summary>
    ''' The record at list position i gets clearRecMem(True, i + 1). Positions 0 to 49 map to slots
    ''' 1 to 50, and position 50 is only cleared, not passed to clearRecMem. BOT_AI and the list
    ''' itself are emptied after every record has been cleared.
    ''' </summary>
    Sub clear()
        Dim x As Integer = 1
        For Each val As ExtendedRRR In NEW_RRR_LIST
            If x <= 50 Then clearRecMem(True, x)
            val.clear()
            val.CREATED_BOTS = 0
            x += 1
        Next
        BOT_AI.Clear()
        NEW_RRR_LIST.Clear()
    End Sub
    ''' <summary>
    ''' Maps driver index to recording id to record. For example, BOT_RRR_ID(2) = 5 with 51 records
    ''' returns record 5. An id below 1 or past the list end returns a new, separate ExtendedRRR,
    ''' and changes made to it are not kept in NEW_RRR_LIST.
    ''' </summary>
    Function getBotRecord(ByVal BotID As Integer) As ExtendedRRR
        If BOT_RRR_ID(BotID) >= 1 AndAlso NEW_RRR_LIST.Count > BOT_RRR_ID(BotID) Then
            Return NEW_RRR_LIST(BOT_RRR_ID(BotID))
        End If
        Return New ExtendedRRR()
    End Function
    ''' <summary>
    ''' Requires the player to be in a vehicle. CarrecInOut.record is emptied on every toggle, stop
    ''' included. BOTS(0) is created on demand, and its REC flag is flipped with the start time
    ''' recorded. clearAll(False) runs only when recording is switched on.
    ''' </summary>
    Sub recordingToggle()
        If GTA.Game.LocalPlayer.Character.isSittingInVehicle = False Then showInfo("Please enter vehicle to start recording.", False, 5000) : Exit Sub
        CarrecInOut.record.Clear()
        If BOTS.Count = 0 Then
            setNumberOfBots(New GTA.ParameterCollection(1))
        End If
        BOTS(0).REC = Not BOTS(0).REC
        BOTS(0).REC_START_TIME = getTimerA()
        If BOTS(0).REC = False Then
            showInfo("You are now recording: " & BOTS(0).REC, False, 5000)
        Else
            showInfo("You are now recording: " & BOTS(0).REC, False, 5000)
            clearAll(False)
        End If
    End Sub
    Public OVERWRITE_QUESTION As Boolean = False

End Module
