' Spawns vehicles with drivers that replay the game's car recordings, and later restarts those
' playbacks when they stop. createBotAndPlay builds a bot. It picks a model and registers the car
' in RRRBot.REC_CAR2, whose index becomes the bot ID used by every per-bot array, with BOT_RRR_ID
' mapping that index back to a recording slot. It then dresses the car and driver from ini data,
' places the car and starts a paused playback. updateVehicleRotationWithMatrix writes the
' recording's first orientation straight into the vehicle's matrix in memory. reloadBot queues a
' bot in reloadList and restarts its playback with AI, while reloadListNow walks that queue and
' does nothing while is_loading_new_bot is set.
Imports GTA
Imports System.Math
Imports MemBiter.Functions
Module RRR_CreateAndReload
    ''' <summary>
    ''' Raised by createBotAndPlay once its first two checks pass, and lowered again on every later
    ''' exit. reloadListNow returns at once while it is True.
    ''' </summary>
    Public is_loading_new_bot As Boolean = False
    ''' <summary>
    ''' When True, createBotAndPlay leaves the driver's skin as created instead of applying
    ''' BOT_PED_COMPONENTS.
    ''' </summary>
    Public is_Mixed_Rec As Boolean = False
    ''' <summary>
    ''' Set to -1 by both outcomes of reloadBot's running-playback branch.
    ''' </summary>
    Private rPlayback As Integer = 0

    ''' <summary>
    ''' Creates new bot and starts playback
    ''' </summary>
    Public Sub createBotAndPlay(ByVal ID As Integer, Optional ByVal withAI As Boolean = True, Optional ByVal Speed As Single = 1, Optional ByVal isLooped As Boolean = False)

        ' ID is a slot in RRRBot.NEW_RRR_LIST. That slot's CREATED_BOTS counter picks which entry
        ' of its car model and extras lists this bot uses, so the Nth bot of a slot uses entry N.
        ' newCar stays Nothing when no model applies, and the Game.Exists check below then only
        ' prints a message.
        Dim newCar As Vehicle = Nothing

        ' A status of 0 stops here, before the loading flag is raised, so no reset is needed.
        If RRR_FileData.getRecStatus(ID) = 0 Then
            Exit Sub
        End If

        ' Stops creation once the bot list reaches the configured driver limit.
        If RRRBot.REC_CAR2.Count >= InterCom.MAX_DRIVERS Then
            DrawHUD.showInfo("Cannot create more vehicles. Set max drivers in ini.", False, 5000)
            Exit Sub
        End If

        is_loading_new_bot = True

        Dim newPosition As Vector3
        Dim BOT_ID As Integer
        Dim PedModel As Model
        Dim DriverPed As Ped
        Dim thisPed As Ped
        Dim sCarComponents As String
        Dim CarComponents() As String
        Dim iC As Integer
        Dim i As Integer
        Dim PedComponents() As String
        Dim newCarAddr As GTA.base.iAddressableObject

        Dim Pt5 As Vector3
        Dim CurPt As Vector3
        Dim NewPos As Vector3
        Dim NewBlip As Blip

        ' The slot's own model for this bot index is used first. Otherwise DEFAULT_MODEL decides:
        ' "PLAYER" copies the player's current vehicle model and creates nothing when the player
        ' is on foot, "RANDOM" lets the game choose, and any other text is converted to a Model.
        ' Each car spawns around the player within 10 units.
        If RRRBot.NEW_RRR_LIST(ID).AI_CAR_MODELS(RRRBot.NEW_RRR_LIST(ID).CREATED_BOTS) <> Nothing Then
            newCar = World.CreateVehicle(CType(RRRBot.NEW_RRR_LIST(ID).AI_CAR_MODELS(RRRBot.NEW_RRR_LIST(ID).CREATED_BOTS), Model), Game.LocalPlayer.Character.Position.Around(10))
        Else 'Create default again
            If DEFAULT_MODEL.ToUpper = "PLAYER" Then
                If Game.LocalPlayer.Character.isSittingInVehicle Then
                    newCar = World.CreateVehicle(Game.LocalPlayer.Character.CurrentVehicle.Model, Game.LocalPlayer.Character.Position.Around(10))
                End If
            ElseIf DEFAULT_MODEL.ToUpper = "RANDOM" Then
                newCar = World.CreateVehicle(Game.LocalPlayer.Character.Position.Around(10))
            Else
                newCar = World.CreateVehicle(CType(DEFAULT_MODEL, Model), Game.LocalPlayer.Character.Position.Around(10))
            End If
        End If

        If Game.Exists(newCar) Then
            newCar.isRequiredForMission = True
            Game.Console.Print("Creating bot #" & RRRBot.NEW_RRR_LIST(ID).CREATED_BOTS & " in slot " & ID)

            ' The copied heading also becomes FIRST_POLE_HEADING in the AI branch below.
            If Game.LocalPlayer.Character.isSittingInVehicle Then
                newCar.Heading = Game.LocalPlayer.Character.CurrentVehicle.Heading
            End If


            ' Without a loaded recording, the car stays spawned with no driver or playback, and
            ' only the slot counters below are updated.
            If Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", ID) Then
                updateVehicleRotationWithMatrix(newCar, ID)

                If Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", newCar, ID) Then
                    Game.Console.Print("Car is already playing recording")
                    is_loading_new_bot = False : Exit Sub
                End If
                BOT_ID = 0
                ' The car's index in REC_CAR2 becomes BOT_ID, the key into BOT_RRR_ID, BOT_AI,
                ' BOT_STATE and the colour, model and multiplier tables. Example: with two bots
                ' already listed, the new one gets BOT_ID 2 and BOT_RRR_ID(2) = ID.
                If RRRBot.REC_CAR2.IndexOf(newCar) = -1 Then
                    RRRBot.REC_CAR2.Add(newCar)
                    BOT_RRR_ID(RRRBot.REC_CAR2.Count - 1) = ID
                    BOT_ID = RRRBot.REC_CAR2.Count - 1
                Else
                    Game.Console.Print("Car is somehow already created... Quitting")
                    is_loading_new_bot = False : Exit Sub
                End If
                ' The AI flag stays False unless the AI branch completes, so reloadBot later
                ' refuses looped and plain-playback bots.
                RRRBot.BOT_AI(BOT_ID) = False
                RRRBot.IS_CLEARED = False


                ' Each BOT_CAR_COLORS entry packs four colour indices as X, Y, Z, W, for body, the
                ' two feature colours and specular.
                newCar.Color = INIFile.BOT_CAR_COLORS(BOT_ID).X
                newCar.FeatureColor1 = INIFile.BOT_CAR_COLORS(BOT_ID).Y
                newCar.FeatureColor2 = INIFile.BOT_CAR_COLORS(BOT_ID).Z
                newCar.SpecularColor = INIFile.BOT_CAR_COLORS(BOT_ID).W

                RRRBot.REC_TIMER = getTimerA()

                If newCar.Model.isCar Or newCar.Model.isBike Then
                    ' Extras 1 to 9 are first turned off (flag 1), and then only the listed ones are
                    ' turned on again (flag 0), as saveBot lists the enabled extras.
                    For iC = 1 To 9
                        Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", newCar, iC, 1)
                    Next
                    ' Example: the string "2,5,x,0" turns extras 2 and 5 back on, while the
                    ' non-numeric entry and the 0 are skipped.
                    sCarComponents = RRRBot.NEW_RRR_LIST(ID).BOT_CAR_COMPONENTS(RRRBot.NEW_RRR_LIST(ID).CREATED_BOTS)
                    CarComponents = sCarComponents.Split(",")
                    If CarComponents.Length > 0 Then
                        For i = 0 To CarComponents.Length - 1
                            If IsNumeric(CarComponents(i)) Then
                                Game.Console.Print("Setting up custom extras")
                                If Int32.Parse(CarComponents(i)) > 0 Then
                                    Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", newCar, Int32.Parse(CarComponents(i)), 0)
                                End If

                            End If

                        Next
                    Else 'probably a single char
                        If IsNumeric(sCarComponents) Then
                            Game.Console.Print("Setting up custom extras")
                            If Int32.Parse(sCarComponents) > 0 Then
                                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", newCar, Int32.Parse(sCarComponents))
                            End If

                        End If
                    End If

                End If


                Game.Console.Print("trying to create ped with hash : " & BOT_MODELS(BOT_ID))
                ' BOT_MODELS holds one model hash per bot index. A driver that is already seated
                ' is kept, and a hash that is not a ped model gets a default driver instead.
                PedModel = New Model(BOT_MODELS(BOT_ID))

                If PedModel.isPed Then
                    If Not Game.Exists(newCar.GetPedOnSeat(VehicleSeat.Driver)) Then
                        newCar.CreatePedOnSeat(VehicleSeat.Driver, BOT_MODELS(BOT_ID))
                    End If

                Else
                    If Not Game.Exists(newCar.GetPedOnSeat(VehicleSeat.Driver)) Then
                        newCar.CreatePedOnSeat(VehicleSeat.Driver)
                    End If

                    Game.Console.Print("Invalid ped model.")
                End If

                DriverPed = newCar.GetPedOnSeat(VehicleSeat.Driver)

                ' Marking the driver as mission-required keeps the game from removing it while it
                ' drives for the bot.
                If Game.Exists(DriverPed) Then
                    DriverPed.isRequiredForMission = True
                    Native.Function.Call("SET_CHAR_WILL_DO_DRIVEBYS", DriverPed, True)
                End If


                newPosition = newCar.Position

                ' A missing driver exits here after the car was already added to REC_CAR2, so the
                ' CREATED_BOTS update at the end is skipped.
                thisPed = newCar.GetPedOnSeat(VehicleSeat.Driver)
                If Game.Exists(thisPed) Then
                    If Not is_Mixed_Rec Then
                        sCarComponents = INIFile.BOT_PED_COMPONENTS(BOT_ID)
                        PedComponents = sCarComponents.Split(",")
                        Game.Console.Print("Updaing ped skin components...")
                        ' Twelve entries are read as six drawable/texture pairs for head, upper
                        ' body, lower body, feet, hair and Suse, in that order. A shorter list
                        ' leaves the skin unchanged.
                        If PedComponents.Length >= 12 Then
                            thisPed.Skin.Component(PedComponent.Head).ChangeIfValid(CInt(PedComponents(0)), CInt(PedComponents(1)))
                            thisPed.Skin.Component(PedComponent.UpperBody).ChangeIfValid(CInt(PedComponents(2)), CInt(PedComponents(3)))
                            thisPed.Skin.Component(PedComponent.LowerBody).ChangeIfValid(CInt(PedComponents(4)), CInt(PedComponents(5)))
                            thisPed.Skin.Component(PedComponent.Feet).ChangeIfValid(CInt(PedComponents(6)), CInt(PedComponents(7)))
                            thisPed.Skin.Component(PedComponent.Hair).ChangeIfValid(CInt(PedComponents(8)), CInt(PedComponents(9)))
                            thisPed.Skin.Component(PedComponent.Suse).ChangeIfValid(CInt(PedComponents(10)), CInt(PedComponents(11)))
                        End If

                    End If
                Else
                    Game.Console.Print("Error creating ped : " & BOT_MODELS(BOT_ID))
                    is_loading_new_bot = False : Exit Sub
                End If

                ' Looped playback is started and paused at once, and the module-wide IS_PAUSED
                ' flag is set rather than a per-bot one.
                If isLooped Then
                    RRRBot.IS_LOOPED = True
                    RRRBot.IS_CLEARED = False
                    Native.Function.Call("START_PLAYBACK_RECORDED_CAR_LOOPED", newCar, ID)
                    Native.Function.Call("PAUSE_PLAYBACK_RECORDED_CAR", newCar)
                    RRRBot.IS_PAUSED = True

                Else
                    If withAI Then
                        Game.Console.Print("Reading start pos...")
                        ' Points 5 and 6 of the recording are read from memory. If point 5 reads
                        ' as the zero vector, point 0 is used as the start instead.
                        Pt5 = RRR_FileData.readPosFromMemory(ID, 5)
                        CurPt = RRR_FileData.readPosFromMemory(ID, 6)

                        NewPos = (Pt5 - CurPt)
                        ' Only axes of the difference above 1 are divided by REC_DENSITY. Example:
                        ' a difference of (4, 0.5, -3) with density 2 becomes (2, 0.5, -3).
                        If NewPos.X > 1 Then NewPos.X = NewPos.X / InterCom.BOTS(0).REC_DENSITY
                        If NewPos.Y > 1 Then NewPos.Y = NewPos.Y / InterCom.BOTS(0).REC_DENSITY
                        If NewPos.Z > 1 Then NewPos.Z = NewPos.Z / InterCom.BOTS(0).REC_DENSITY
                        If Pt5 = New Vector3(0, 0, 0) Then Pt5 = RRR_FileData.readPosFromMemory(ID, 0)
                        ' Each AI bot overwrites this heading with its own, which was copied from
                        ' the player's vehicle.
                        FIRST_POLE_HEADING = newCar.Heading


                        Game.Console.Print("Checking blips...")
                        If SHOW_BLIPS Then
                            NewBlip = newCar.AttachBlip
                            ' The blip colour is the bot index, so each bot gets a different
                            ' colour value.
                            NewBlip.Icon = CType(68, BlipIcon)
                            NewBlip.Color = BOT_ID
                        End If

                        ' Only the first bot in the list fixes the grid origin, and later bots are
                        ' placed relative to it.
                        If RRRBot.REC_CAR2.Count = 1 Then
                            FIRST_POLE_POSITION = RRRBot.REC_CAR2(BOT_ID).Position
                        End If


                        Game.Console.Print("Calculating pole position...")

                        ' POLE_POSITIONS is indexed by this bot's index. With an entry, the car
                        ' goes to origin + heading direction × Y + (heading − 90) direction × X.
                        ' Example: entry (3, -6) moves it 6 units against the heading and 3 units
                        ' along heading − 90. Without an entry, Pt5 is used unless it is zero.
                        If RRRBot.POLE_POSITIONS.Count > (RRRBot.REC_CAR2.Count - 1) Then
                            NewPos = (FIRST_POLE_POSITION + Helper.HeadingToDirection(FIRST_POLE_HEADING) * RRRBot.POLE_POSITIONS(RRRBot.REC_CAR2.Count - 1).Y)
                            NewPos = (NewPos + Helper.HeadingToDirection(FIRST_POLE_HEADING - 90) * RRRBot.POLE_POSITIONS(RRRBot.REC_CAR2.Count - 1).X)
                            newCar.Position = NewPos
                        Else
                            If Pt5 <> New Vector3(0, 0, 0) Then
                                newCar.Position = Pt5
                            End If
                        End If

                        Game.Console.Print("Trying to start playback...")

                        ' The speed is a percentage times the per-bot multiplier, and "/" is
                        ' floating division here. Example: RRR_SPEED_FIX 120 and multiplier 0.9
                        ' give 1.2 × 0.9 = 1.08, which is stored as the maximum and passed to
                        ' playback.
                        BOT_MAX_SPEED(BOT_ID) = (RRR_SPEED_FIX / 100) * BOT_MULTIPLIERS(BOT_ID)

                        Native.Function.Call("START_PLAYBACK_RECORDED_CAR_USING_AI", newCar, ID)
                        Native.Function.Call("SET_PLAYBACK_SPEED", newCar, (RRR_SPEED_FIX / 100) * BOT_MULTIPLIERS(BOT_ID))
                        Native.Function.Call("PAUSE_PLAYBACK_RECORDED_CAR", newCar)


                        ' Friction is written directly at offsets of the vehicle's memory address.
                        ' Wheels 0 and 2 get the front value and wheels 1 and 3 the rear value,
                        ' and non-car models are skipped.
                        newCarAddr = newCar

                        If newCar.Model.isCar Then
                            SetFloat(CVehicle.EntityOffset.Wheel0Friction, newCarAddr.MemoryAddress, InterCom.BOTS(0).FRICTION_FRONT_FIX)
                            SetFloat(CVehicle.EntityOffset.Wheel1Friction, newCarAddr.MemoryAddress, InterCom.BOTS(0).FRICTION_REAR_FIX)
                            SetFloat(CVehicle.EntityOffset.Wheel2Friction, newCarAddr.MemoryAddress, InterCom.BOTS(0).FRICTION_FRONT_FIX)
                            SetFloat(CVehicle.EntityOffset.Wheel3Friction, newCarAddr.MemoryAddress, InterCom.BOTS(0).FRICTION_REAR_FIX)
                        End If

                        ' This is the only place in createBotAndPlay where BOT_AI becomes True,
                        ' which reloadBot requires.
                        RRRBot.IS_PAUSED = True
                        RRRBot.BOT_AI(BOT_ID) = True
                        Game.Console.Print("Setting AI state to true: RRR " & ID)
                        Game.Console.Print("Bot ID" & RRRBot.NEW_RRR_LIST(ID).CREATED_BOTS)
                        Game.Console.Print("State " & RRRBot.BOT_AI(BOT_ID))

                    Else
                        ' Plain playback without AI leaves BOT_AI False.
                        Native.Function.Call("START_PLAYBACK_RECORDED_CAR", newCar, ID)
                        Native.Function.Call("PAUSE_PLAYBACK_RECORDED_CAR", newCar)
                        RRRBot.IS_PAUSED = True
                    End If
                End If

                Native.Function.Call("SET_CAR_COLLISION", newCar, True)
                ' Any state other than 871 lets reloadListNow send the bot to reloadBot.
                BOT_STATE(BOT_ID) = 100
                BOT_CURRENT_THOUGHTS(BOT_ID).mindset = RRRBot.BotThoughts.isReloading
                BOT_CURRENT_THOUGHTS(BOT_ID).mindval = "Playing: " & BOT_RRR_ID(BOT_ID) & " : " & Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", newCar, BOT_RRR_ID(BOT_ID))
            Else
                Game.Console.Print("Recording has not been loaded. " & ID)
            End If

            ' These counters update whenever the car exists, even without a loaded recording. When
            ' the slot creates its first bot, START_CAR_ARRAY_OFFSET is taken as the last REC_CAR2
            ' index, and END is always START + 1. Example: first bot at index 3 gives START 3 and
            ' END 4.
            If RRRBot.NEW_RRR_LIST(ID).CREATED_BOTS = 0 Then
                RRRBot.NEW_RRR_LIST(ID).START_CAR_ARRAY_OFFSET = RRRBot.REC_CAR2.Count - 1
            End If
            RRRBot.NEW_RRR_LIST(ID).CREATED_BOTS += 1
            RRRBot.NEW_RRR_LIST(ID).END_CAR_ARRAY_OFFSET = RRRBot.NEW_RRR_LIST(ID).START_CAR_ARRAY_OFFSET + 1
        Else
            Game.Console.Print("Bot was not created. Invalid model or not enough models in a user list.")
        End If

        is_loading_new_bot = False


    End Sub

    ''' <summary>
    ''' Every car in REC_CAR2 is restarted on recording ID, whichever recording it used before, and
    ''' left paused. A car already playing ID is stopped first. IS_PAUSED is set even when the
    ''' recording is not loaded, and the info message appears once per car.
    ''' </summary>
    Public Sub syncRecordingWithPlayback(ByVal ID As Integer)
        For Each newCar As Vehicle In RRRBot.REC_CAR2
            RRRBot.IS_PAUSED = True
            If Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", ID) Then
                If Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", newCar, ID) Then
                    Native.Function.Call("STOP_PLAYBACK_RECORDED_CAR", newCar)
                    Native.Function.Call("START_PLAYBACK_RECORDED_CAR", newCar, ID)
                    Native.Function.Call("PAUSE_PLAYBACK_RECORDED_CAR", newCar)
                Else
                    Native.Function.Call("START_PLAYBACK_RECORDED_CAR", newCar, ID)
                    Native.Function.Call("PAUSE_PLAYBACK_RECORDED_CAR", newCar)
                End If
                DrawHUD.showInfo("Synchronized rec with playback " & ID, False, 5000)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Forces the vehicle to the recording's first orientation by writing its matrix in memory,
    ''' then moves it onto the recording.
    ''' </summary>
    Public Sub updateVehicleRotationWithMatrix(ByVal vh As Vehicle, ByVal ID As Integer)
        If Not Game.Exists(vh) Then Exit Sub


        Dim vehAddr As GTA.base.iAddressableObject
        Dim nStatus As Integer
        Dim matrixAddr As Integer

        vehAddr = vh
        ' Rotation is zeroed through the API first, and the writes below then replace the right
        ' and up rows of the matrix.
        vh.Rotation = New Vector3(0, 0, 0)

        ' The int at offset 32 of the vehicle object is used as the address of its matrix.
        matrixAddr = GetInt(32, vehAddr.MemoryAddress)

        nStatus = getRecStatus(ID)

        ' A status of 0 or above 100 is treated as unreadable, and the car keeps its zero rotation
        ' and current position.
        If nStatus = 0 Or nStatus > 100 Then
            Game.Console.Print("Error reading Rec " & ID & " from memory")
            Exit Sub
        End If


        Dim nRight As Vector3
        Dim nUp As Vector3

        nRight = readRotRightFromMemory(ID, 0)
        nUp = readRotTopFromMemory(ID, 0)
        For i As Integer = 0 To 1
            ' Floats at 0/4/8 hold the right vector and 16/20/24 the up vector. Rows are 16 bytes
            ' apart, so the fourth float of each row is not written.
            SetFloat(0, matrixAddr, nRight.X) 'Right
            SetFloat(4, matrixAddr, nRight.Y) 'Right
            SetFloat(8, matrixAddr, nRight.Z) 'Right
            SetFloat(16, matrixAddr, nUp.X) 'Up
            SetFloat(20, matrixAddr, nUp.Y) 'Up
            SetFloat(24, matrixAddr, nUp.Z) 'Up

        Next


        'Reposition the car also
        Dim nPos As Vector3 = readPosFromMemory(ID, 0)

        ' A zero point 0 leaves the car where it is. Otherwise the car is placed at point 0, which
        ' is logged, and then at point 5 without any zero check.
        If nPos = New Vector3(0, 0, 0) Then Exit Sub
        vh.Position = nPos
        Game.Console.Print("Repositioning car to record " & ID & " : " & vh.Position.ToString)
        vh.Position = readPosFromMemory(ID, 5)


    End Sub

    ''' <summary>
    ''' ID is a bot index, and its recording comes from BOT_RRR_ID. The car is moved to Point only
    ''' while its playback is running, and playback is not restarted.
    ''' </summary>
    Public Sub teleportBotToPoint(ByVal ID As Integer, ByVal Point As Integer)
        Dim nPos As Vector3

        If Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", BOT_RRR_ID(ID)) Then
            If Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", RRRBot.REC_CAR2(ID), BOT_RRR_ID(ID)) Then
                nPos = RRR_FileData.readPosFromMemory(BOT_RRR_ID(ID), Point)
                RRRBot.REC_CAR2(ID).Position = nPos

                Game.Console.Print("Teleporint")

            End If
        End If


    End Sub

    ''' <summary>
    ''' Console handler that acts only on bot 0. It stores the parsed point both locally and in
    ''' InterCom, then re-applies the recording's start orientation and position. Input that does
    ''' not parse, or an empty bot list, changes nothing.
    ''' </summary>
    Public Sub teleportBot(ByVal e As GTA.ParameterCollection)
        Dim point As Integer
        If Int32.TryParse(e(0), point) Then
            If RRRBot.REC_CAR2.Count > 0 Then
                BOT_CURRENT_PT(0) = point
                InterCom.BOTS(0).REC_CURRENT(0) = point
                updateVehicleRotationWithMatrix(RRRBot.REC_CAR2(0), BOT_RRR_ID(0))
            End If

        End If
    End Sub

    Public Sub setBotThought(ByVal ID As Integer, ByVal Thought As RRRBot.BotThoughts, ByVal Val As String)
        ' IDs outside the current bot list are ignored silently.
        If ID < RRRBot.REC_CAR2.Count And ID >= 0 Then
            BOT_CURRENT_THOUGHTS(ID).mindset = Thought
            BOT_CURRENT_THOUGHTS(ID).mindval = Val
        End If

    End Sub

    Public Sub reloadBot(ByVal Id As Integer)
        ' Counted before any check, so calls rejected while paused are included too. The count
        ' appears in the thought text.
        reloadCount += 1
        If RRRBot.IS_PAUSED Then Exit Sub

        If Not Game.Exists(RRRBot.REC_CAR2(Id)) Then
            Game.Console.Print("Error car doesnt exit. @ " & Id)

            Exit Sub
        End If

        ' The Contains check keeps the queue unique. Since reloadListNow only passes IDs already
        ' in the list, this never changes the list during its For Each.
        If Not reloadList.Contains(Id) Then
            reloadList.Add(Id)
        End If

        ' A non-AI bot is marked as not needing reload and left as it is.
        If Not RRRBot.BOT_AI(Id) Then
            BOT_CURRENT_THOUGHTS(Id).mindset = RRRBot.BotThoughts.isReloading
            BOT_CURRENT_THOUGHTS(Id).mindval = "Is not AI error >> " & reloadCount
            BOT_SHOULD_RLD(Id) = False
            Game.Console.Print("Is not AI, error")
            Exit Sub
        End If

        Dim mPt As Integer
        Dim recPos As Vector3
        Dim RecLastPos As Vector3
        Dim sPed As Ped
        Dim rPos As Single
        If Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", BOT_RRR_ID(Id)) Then

            sPed = RRRBot.REC_CAR2(Id).GetPedOnSeat(VehicleSeat.Driver)

            If Not Game.Exists(sPed) Then
                Exit Sub
            End If


            mPt = getTotalRecCount(BOT_RRR_ID(Id))
            recPos = RRR_FileData.readPosFromMemory(BOT_RRR_ID(Id), 0)
            RecLastPos = RRR_FileData.readPosFromMemory(BOT_RRR_ID(Id), mPt - 1)

            setBotThought(Id, RRRBot.BotThoughts.isReloading, "Before playback test " & reloadCount)
            ' When playback has stopped, the driver gets temp action 23 for 2000 ms and the timer
            ' is set 2000 ms ahead. The state becomes 321, and AI playback restarts at speed 1.0,
            ' not the multiplier set at creation.
            If Not Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", RRRBot.REC_CAR2(Id), BOT_RRR_ID(Id)) Then
                DrawHUD.showInfo("Playback is not going on for " & BOT_NAMES(Id) & " and should be loaded", False, 5000)
                Dim GPed As Ped
                GPed = RRRBot.REC_CAR2(Id).GetPedOnSeat(VehicleSeat.Driver)
                If Game.Exists(GPed) Then
                Native.Function.Call("TASK_CAR_TEMP_ACTION", GPed, RRRBot.REC_CAR2(Id), 23, 2000)
                End If
                BOT_TIMER(Id) = getTimerA() + 2000
                BOT_STATE(Id) = 321
                Native.Function.Call("START_PLAYBACK_RECORDED_CAR_USING_AI", RRRBot.REC_CAR2(Id), BOT_RRR_ID(Id))
                Native.Function.Call("SET_PLAYBACK_SPEED", RRRBot.REC_CAR2(Id), 1.0F)
                BOT_SHOULD_RLD(Id) = True
                RRRBot.BOT_AI(Id) = True
                BOT_CURRENT_PT(Id) = 20
                setBotThought(Id, RRRBot.BotThoughts.isReloading, "Tryig to start with AI " & reloadCount)
                Exit Sub
            End If

            rPos = Native.Function.Call(Of Single)("FIND_POSITION_IN_RECORDING", RRRBot.REC_CAR2(Id))
            setBotThought(Id, RRRBot.BotThoughts.isReloading, "Ongoing playback pos@ " & rPos & " #" & reloadCount)


            ' For running playback, AI playback is restarted either at position 0 with
            ' BOT_CURRENT_PT above 0, or past 0 with non-negative speed. State 871 makes
            ' reloadListNow wait instead of reloading again, and the timer is set 1000 ms ahead.
            If (rPos = 0 And BOT_CURRENT_PT(Id) > 0) Or (rPos > 0 And RRRBot.REC_CAR2(Id).Speed >= 0) Then
                setBotThought(Id, RRRBot.BotThoughts.isReloading, "Playback is on")
                Native.Function.Call("STOP_PLAYBACK_RECORDED_CAR", RRRBot.REC_CAR2(Id))

                Native.Function.Call("START_PLAYBACK_RECORDED_CAR_USING_AI", RRRBot.REC_CAR2(Id), BOT_RRR_ID(Id))
                BOT_STATE(Id) = 871
                Native.Function.Call("SET_PLAYBACK_SPEED", RRRBot.REC_CAR2(Id), 1.0F)
                BOT_SHOULD_RLD(Id) = False
                BOT_CURRENT_PT(Id) = 20
                RRRBot.BOT_AI(Id) = True
                rPlayback = -1

                BOT_TIMER(Id) = getTimerA() + 1000
            Else
                ' If neither condition holds, playback keeps running unchanged.
                rPlayback = -1
                Exit Sub
            End If

            setBotThought(Id, RRRBot.BotThoughts.isReloading, "time " & rPos)
        Else
            ' The bot stays queued in reloadList, so reloadListNow skips it until its recording is
            ' loaded.
            DrawHUD.showInfo(BOT_RRR_ID(Id) & " IS NOT LOADED", False, 5000)
            Game.Console.Print("Cannot reload bot. RRR is not loaded")
            setBotThought(Id, RRRBot.BotThoughts.isReloading, "REC " & BOT_RRR_ID(Id) & " NOT LOADED")
        End If

    End Sub

    Public Sub reloadListNow()
        Dim anyWaiting As Boolean = False
        Dim cintTotal As Integer = 0
        ' The whole pass is skipped while createBotAndPlay is adding to REC_CAR2.
        If is_loading_new_bot Then
            Exit Sub
        End If

        If reloadList.Count > 0 Then
            For Each pid As Integer In reloadList
                ' Action is taken only for queued IDs that index an existing car, have a loaded
                ' recording, are AI bots and have stopped playback. State 871 counts as waiting,
                ' and any other state goes through reloadBot, which itself returns early while
                ' IS_PAUSED is set.
                If RRRBot.REC_CAR2.Count > pid Then
                    If Game.Exists(RRRBot.REC_CAR2(pid)) Then
                        If Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", BOT_RRR_ID(pid)) Then
                            If RRRBot.BOT_AI(pid) Then
                                If Not Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", RRRBot.REC_CAR2(pid), BOT_RRR_ID(pid)) Then
                                    If BOT_STATE(pid) = 871 Then
                                        anyWaiting = True
                                        BOT_SHOULD_RLD(pid) = False
                                        DrawHUD.showInfo("Waiting for reload...", False, 5000)
                                    Else
                                        BOT_SHOULD_RLD(pid) = True
                                        reloadBot(pid)
                                        DrawHUD.showInfo("Reloading list..", False, 5000)
                                    End If

                                    cintTotal += 1
                                Else
                                    If RRRBot.REC_CAR2(pid).Speed = 0 And BOT_CURRENT_THOUGHTS(pid).mindset = RRRBot.BotThoughts.NotInitialized Then
                                        cintTotal += 1
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            Next

            ' One waiting bot clears the whole queue, including entries just reloaded, and they
            ' come back only through another reloadBot call.
            If anyWaiting Then
                reloadList.Clear()
            End If
        End If

    End Sub

End Module
