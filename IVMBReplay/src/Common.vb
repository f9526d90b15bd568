' Gathers the mod's shared helpers: wrappers that call game natives and read their results back
' through Pointer out-parameters, a world-to-screen helper that caches its last answer in module
' fields, Shared registries that track mission blips and vehicles until Release hands them back,
' and small vector types filled from raw memory. CVehicle pairs a vehicle handle with its memory
' address and reads or writes fields at fixed byte offsets through MemBiter calls. viewX and
' viewY, the blip and vehicle collections and the unnamed-blip counter keep their values between
' calls, so the registries hold every entry until Release clears them.
Imports System.Drawing
Imports System.Collections.ObjectModel
Imports GTA
Imports GTA.Native
Imports TheCodeKing.Net.Messaging


Module Common

    ''' <summary>
    ''' Starts at the value 1, which is not one of the named EntityOffset members; the enum type
    ''' still accepts it through CType.
    ''' </summary>
    Public SearchOffset As CVehicle.EntityOffset = CType(1, CVehicle.EntityOffset) 'Current seam for searching the offset
    Public IntValue As Single = 0
    Public FloatValue As Single = 0.05
    Public HUD As DrawString = New DrawString
    Public HUD2 As DrawString = New DrawString
    Public COLORS As Collection(Of BlipColor) = New Collection(Of BlipColor)
    Public DEFAULT_MODEL As String = "PLAYER"

    'Globals for preventing unneeded calls to native functions
    Public viewX As Single = 0
    ''' <summary>
    ''' Together with viewX this holds the last screen position returned by
    ''' GetScreenPositionFromWorldCoordinate, starting at 0, so the first call refreshes the pair
    ''' only if the world X and Y are both more than 20 away from 0.
    ''' </summary>
    Public viewY As Single = 0

    Sub debugThis(ByVal message As String, Optional ByVal str2 As String = "")
        DrawHUD.showInfo(message, False, 5000)
    End Sub

#Region "General Functions"

    Public Class Debugger
        Public Shared Sub Print(ByVal Message As String)
            ' Broadcasts the text on the "character" channel of the TheCodeKing messaging library,
            ' so it reaches whichever listener has subscribed to that channel name rather than
            ' being drawn in the game.
            XDBroadcast.SendToChannel("character", Message)
        End Sub
    End Class

    Public Function getCarHandle(ByVal Car As Vehicle) As Integer
        ' Reads the handle through the GTA.base.iHandleObject interface; CVehicle's constructor
        ' that takes a Vehicle uses the same cast.
        Return CType(Car, GTA.base.iHandleObject).Handle
    End Function

    Function getMouseWheel() As Integer
        ' The native writes its result into this Integer-typed Pointer, and the value is read back
        ' after the call; the helpers below follow the same pattern.
        Dim mouseWheel As Pointer = New Pointer(GetType(Integer))
        GTA.Native.Function.Call(Of Integer)("GET_MOUSE_WHEEL", mouseWheel)
        Return mouseWheel.Value
    End Function

    Function getPhoneRenderID() As Integer
        Dim RID As Pointer = New Pointer(GetType(Integer))
        GTA.Native.Function.Call("GET_MOBILE_PHONE_RENDER_ID", RID)
        ' The pointer's value goes through Integer.Parse rather than being returned directly, so a
        ' value whose text is not a whole number raises a FormatException here.
        getPhoneRenderID = Integer.Parse(RID.Value)
    End Function

    Function getScriptRenderID() As Integer
        Dim RID As Pointer = New Pointer(GetType(Integer))
        GTA.Native.Function.Call("GET_SCRIPT_RENDER_ID", RID)
        getScriptRenderID = Integer.Parse(RID.Value)
    End Function

    Function getTimerA() As Integer
        Return GTA.Native.Function.Call(Of Integer)("TIMERA")
    End Function

    Function GetScreenPositionFromWorldCoordinate(ByVal worldPos As Vector3) As Vector2
        Dim viewportID As Integer = 0
        Dim viewportPointer As Pointer
        Dim screenX As Pointer = New Pointer(GetType(Single))
        Dim screenY As Pointer = New Pointer(GetType(Single))
        viewportPointer = New Pointer(GetType(Integer))
        ' The viewport ID is fetched from the game on every call, and the projection below writes
        ' screen X and Y into two Single pointers.
        GTA.Native.Function.Call("GET_GAME_VIEWPORT_ID", viewportPointer)
        viewportID = viewportPointer.Value
        GTA.Native.Function.Call("GET_VIEWPORT_POSITION_OF_COORD", worldPos.X, worldPos.Y, worldPos.Z, viewportID, screenX, screenY)
        ' The cached pair is refreshed only when X and Y both differ from it by more than 20.
        ' Otherwise the last pair is returned, even though the native call above has run. With
        ' viewX = 100 and worldPos.X = 130, X differs by 30, but if Y differs by 20 or less nothing
        ' changes.
        If Math.Abs(viewX - worldPos.X) > 20 And Math.Abs(viewY - worldPos.Y) > 20 Then
            ' Math.Round with zero digits uses .NET's default to-even rounding, so 12.5 becomes 12
            ' and 13.5 becomes 14.
            viewX = Math.Round(screenX.Value, 0)
            viewY = Math.Round(screenY.Value, 0)
        End If
        Return New Vector2(viewX, viewY)
    End Function

    Function getRandomIntegerInRange(ByVal Low As Integer, ByVal High As Integer) As Integer
        Dim random As Pointer = New Pointer(GetType(Integer))
        ' The pointer is seeded with Low before the call, so Low is what comes back if the native
        ' leaves the pointer unwritten.
        random.SetValue(Low)
        GTA.Native.Function.Call("GENERATE_RANDOM_INT_IN_RANGE", Low, High, random)
        Return random.Value
    End Function

    Function angleBetween(ByVal v1 As Vector3, ByVal v2 As Vector3) As Single
        ' Works in the XY plane only and ignores Z; the result is in radians between -π and π,
        ' e.g. v1 = (0, 0) and v2 = (0, 1) give about 1.571.
        Return Math.Atan2(v2.Y - v1.Y, v2.X - v1.X)
    End Function

#End Region

#Region "Blip Library"

    ''' <summary>
    ''' Keeps two parallel collections: the name at each index belongs to the blip at the same index
    ''' in BlipHandles, and Add, RemoveByName and Release change both together to keep that pairing.
    ''' </summary>
    Public Class MissionBlips

        Public Shared Property BlipHandles As New Collection(Of GTA.Blip)
        Public Shared Property BlipNames As New Collection(Of String)
        Private Shared UnnamedCount As Integer = 0

        ''' <summary>
        ''' Add(a), then Add(b, "x"), then Add(c) gives the names blip1, x and blip2. A
        ''' caller-supplied name is not checked against existing ones, so duplicates, including a
        ''' manual "blip1", can be stored.
        ''' </summary>
        Public Shared Sub Add(ByVal BliptoAdd As Blip, Optional ByVal BlipName As String = "")
            BlipHandles.Add(BliptoAdd)
            If Not BlipName = "" Then
                BlipNames.Add(BlipName)
            Else
                ' The default name counts every unnamed blip added, so the first is "blip1" and a
                ' name is not given again after a removal.
                UnnamedCount += 1
                BlipNames.Add("blip" & UnnamedCount)
            End If
        End Sub

        Public Shared Sub RemoveByName(ByVal BlipName As String)
            ' IndexOf finds the first match only, so with duplicate names one call removes just
            ' the earliest blip under that name; an unknown name leaves both collections
            ' untouched.
            Dim index As Integer = BlipNames.IndexOf(BlipName)
            If Not index = -1 Then
                BlipNames.RemoveAt(index)
                Dim blp As Blip = BlipHandles.Item(index)
                ' The blip is deleted only if the game still has it, but its entry is removed from
                ' the collection either way.
                If Game.Exists(blp) Then blp.Delete()
                BlipHandles.RemoveAt(index)
            End If
        End Sub

        ''' <summary>
        ''' Deletes every blip the game still has, then empties both collections; UnnamedCount is
        ''' not reset, so later unnamed blips carry on numbering from where they stopped.
        ''' </summary>
        Public Shared Sub Release()
            For Each BlipHandle As Blip In BlipHandles
                If Game.Exists(BlipHandle) Then
                    BlipHandle.Delete()
                End If
            Next
            BlipHandles.Clear()
            BlipNames.Clear()
        End Sub

    End Class

#End Region

#Region "Vehicle Library"

    Public Class MissionVehicles

        Public Shared Property VehicleHandles As New Collection(Of GTA.Vehicle)

        Public Shared Sub Add(ByVal VehicletoAdd As Vehicle)
            VehicleHandles.Add(VehicletoAdd)
        End Sub

        ''' <summary>
        ''' Clears the mission flag and calls NoLongerNeeded on each vehicle that still exists,
        ''' leaving it to the game to manage; vehicles that no longer exist are simply dropped when
        ''' the collection is cleared.
        ''' </summary>
        Public Shared Sub Release()
            For Each VehicleHandle As Vehicle In VehicleHandles
                If Game.Exists(VehicleHandle) Then
                    VehicleHandle.isRequiredForMission = False
                    VehicleHandle.NoLongerNeeded()
                    VehicleHandle = Nothing
                End If
            Next
            VehicleHandles.Clear()
        End Sub

    End Class

#End Region

#Region "3d Geometry"

    ''' <summary>
    ''' Reads four rows of three floats from memAddress, each row 16 bytes after the last: with off
    ''' = 0 the reads fall at 0, 4, 8, then 16, 20, 24, then 32, 36, 40, then 48, 52, 56, so the
    ''' fourth float of each row (off + 12, 28, 44, 60) is skipped.
    ''' </summary>
    Function getRealVector(ByVal memAddress As Integer, ByVal off As Integer) As RealVector
        Dim vectors As New RealVector
        Dim v1, v2, v3 As Single
        v1 = MemBiter.Functions.GetFloat(off, memAddress) 'RightVector
        v2 = MemBiter.Functions.GetFloat(off + 4, memAddress)
        v3 = MemBiter.Functions.GetFloat(off + 8, memAddress)
        vectors.RightVector = New GTAVector3(v1, v2, v3)

        v1 = MemBiter.Functions.GetFloat(off + 16, memAddress) 'Top Vector
        v2 = MemBiter.Functions.GetFloat(off + 20, memAddress)
        v3 = MemBiter.Functions.GetFloat(off + 24, memAddress)
        vectors.TopVector = New GTAVector3(v1, v2, v3)

        v1 = MemBiter.Functions.GetFloat(off + 32, memAddress) 'Extra Vector
        v2 = MemBiter.Functions.GetFloat(off + 36, memAddress)
        v3 = MemBiter.Functions.GetFloat(off + 40, memAddress)
        vectors.ExtraVector = New GTAVector3(v1, v2, v3)

        v1 = MemBiter.Functions.GetFloat(off + 48, memAddress) 'Position
        v2 = MemBiter.Functions.GetFloat(off + 52, memAddress)
        v3 = MemBiter.Functions.GetFloat(off + 56, memAddress)
        vectors.Position = New GTAVector3(v1, v2, v3)

        Return vectors
    End Function

    ''' <summary>
    ''' A class, so instances are passed by reference and their public fields can be changed by
    ''' whoever holds them; fixVector relies on this.
    ''' </summary>
    Public Class GTAVector3
        Public X As Single = 0
        Public Y As Single = 0
        Public Z As Single = 0
        Public Sub New(ByVal tX As Single, ByVal tY As Single, ByVal tZ As Single)
            X = tX
            Y = tY
            Z = tZ
        End Sub

        Public Function distanceTo(ByVal pos As Vector3) As Single
            Return New Vector3(X, Y, Z).DistanceTo(pos)
        End Function

        ''' <summary>
        ''' Declared Shadows rather than Overrides, so this text is produced only when called
        ''' through a GTAVector3 variable; through an Object reference, including string formatting,
        ''' the base Object.ToString runs instead.
        ''' </summary>
        Public Shadows Function ToString() As String
            Return CStr(X) & ", " & CStr(Y) & ", " & CStr(Z)
        End Function

        Public Shared Operator *(ByVal a As GTAVector3, ByVal b As Single) As GTAVector3
            Return New GTAVector3(a.X * b, a.Y * b, a.Z * b)
        End Operator

        ''' <summary>
        ''' Adds the same scalar to every component: (1, 2, 3) + 0.5 gives (1.5, 2.5, 3.5).
        ''' </summary>
        Public Shared Operator +(ByVal a As GTAVector3, ByVal b As Single) As GTAVector3
            Return New GTAVector3(a.X + b, a.Y + b, a.Z + b)
        End Operator

        Public Shared Operator -(ByVal a As GTAVector3, ByVal b As GTAVector3) As GTAVector3
            Return New GTAVector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

    End Class

    Public Class RealVector
        Public RightVector As GTAVector3
        Public TopVector As GTAVector3
        Public ExtraVector As GTAVector3
        Public Position As GTAVector3
    End Class

    ''' <summary>
    ''' Changes the passed object in place and returns that same object. Each negative component
    ''' becomes 2 minus its magnitude: -0.25 becomes 1.75 and -2 becomes 0, while -3 becomes -1 and
    ''' stays negative.
    ''' </summary>
    Function fixVector(ByVal v As GTAVector3) As GTAVector3
        If v.X < 0 Then
            v.X = 2 - Math.Abs(v.X)
        End If

        If v.Y < 0 Then
            v.Y = 2 - Math.Abs(v.Y)
        End If

        If v.Z < 0 Then
            v.Z = 2 - Math.Abs(v.Z)
        End If

        Return v
    End Function

#End Region

End Module



''' <summary>
''' Wraps one vehicle by its pool handle and memory address; each property below reads or writes a
''' value at an EntityOffset through MemBiter.Functions with the address from getAddress.
''' </summary>
Public Class CVehicle
    Inherits CEntity
    ''' <summary>
    ''' Set only in the constructors, and used by getAddress for the pool lookup whenever no
    ''' positive address has been stored.
    ''' </summary>
    Public ReadOnly Handle As Integer = 0
    Private vehAddress As Integer = 0

    Enum WheelSurface
        BasicRoad = 0
        Zebra = 5
        Grass = 37
        Mud = 34
        Sand = 32
        Pavement = 3
        Pavement2 = 16
        Pavement4 = 12
        Pavement3 = 13
        Ventilation = 57
        Gravel = 8
        Sideroad = 29
        Hole = 59
        Shaft = 62
    End Enum

    ''' <summary>
    ''' With carAddress left at 0, getAddress runs while vehAddress is still 0, so the address comes
    ''' from the vehicle pool lookup; a non-zero carAddress is stored as given without a lookup.
    ''' </summary>
    Public Sub New(ByVal carHandle As Integer, Optional ByVal carAddress As Integer = 0)
        Handle = carHandle
        If carAddress = 0 Then
            vehAddress = getAddress()
        Else
            vehAddress = carAddress
        End If
    End Sub

    Public Sub New(ByVal car As Vehicle)
        Handle = CType(car, GTA.base.iHandleObject).Handle
        vehAddress = getAddress()
    End Sub

    Public ReadOnly Property Address() As Integer
        Get
            Return vehAddress
        End Get
    End Property

    Public Property GasTankHealth() As Single
        Get
            Return MemBiter.Functions.GetFloat(EntityOffset.GasTankHealth, getAddress())
        End Get
        Set(ByVal value As Single)
            MemBiter.Functions.SetFloat(EntityOffset.GasTankHealth, getAddress(), value)
        End Set
    End Property

    Public Property HeadLightsIntensity() As Single
        Get
            Return MemBiter.Functions.GetFloat(EntityOffset.LightIntensity, getAddress())
        End Get
        Set(ByVal value As Single)
            MemBiter.Functions.SetFloat(EntityOffset.LightIntensity, getAddress(), value)
        End Set
    End Property

    ''' <summary>
    ''' Prints the address to the game console on every read and calls getAddress once per
    ''' component, so without a stored address each read performs four pool lookups.
    ''' </summary>
    Public ReadOnly Property ExhaustVector As Vector3
        Get
            Game.Console.Print(getAddress())
            Dim v1, v2, v3 As Single
            v1 = MemBiter.Functions.GetFloat(EntityOffset.CarComponentExhaustX, getAddress())
            v2 = MemBiter.Functions.GetFloat(EntityOffset.CarComponentExhaustY, getAddress())
            v3 = MemBiter.Functions.GetFloat(EntityOffset.CarComponentExhaustZ, getAddress())
            Return New Vector3(v1, v2, v3)
        End Get
    End Property

    Public Property EngineVolumeModifier1() As Single
        Get
            Return MemBiter.Functions.GetFloat(EntityOffset.EngineSoundVol, getAddress())
        End Get
        Set(ByVal value As Single)
            MemBiter.Functions.SetFloat(EntityOffset.EngineSoundVol, getAddress(), value)
        End Set
    End Property

    Public Property EngineVolumeModifier2() As Single
        Get
            Return MemBiter.Functions.GetFloat(EntityOffset.EngineSoundVol2, getAddress())
        End Get
        Set(ByVal value As Single)
            MemBiter.Functions.SetFloat(EntityOffset.EngineSoundVol2, getAddress(), value)
        End Set
    End Property

    Public Property RPMModifier1() As Single
        Get
            Return MemBiter.Functions.GetFloat(EntityOffset.RPMLockAt, getAddress())
        End Get
        Set(ByVal value As Single)
            MemBiter.Functions.SetFloat(EntityOffset.RPMLockAt, getAddress(), value)
        End Set
    End Property

    ''' <summary>
    ''' Only a positive stored address is returned directly; when vehAddress is zero or negative,
    ''' each call searches the vehicle pool by Handle again, and that result is not stored.
    ''' </summary>
    Private Function getAddress() As Integer
        If vehAddress > 0 Then
            Return vehAddress
        End If
        Return MemBiter.Functions.GetAddressOfItemInPool(MemBiter.Functions.VehiclePoolOffset, Handle)
    End Function

    ''' <summary>
    ''' Byte offsets from a vehicle's address, used with MemBiter.Functions. Some members share a
    ''' value, e.g. RearWheelsWidth and Wheel0RealWidth are both &amp;H1530, so converting such a
    ''' value back to a name with ToString gives just one of them.
    ''' </summary>
    Public Enum EntityOffset
        EntityType = &H28 '=1 Vehicle
        ModelID = &H2E
        LastDamageVectorX = &H190
        LastDamageVectorY = &H194
        LastDamageVectorZ = &H198
        HasCollidedWithAnything = &H150
        LastCollidedEntity = &H154
        LastDamagedEntity = &H1E4
        LastDamagedWeapon = &H1EC
        EntityHealth = &H1F0
        CarComponentExhaustX = &H270
        CarComponentExhaustY = &H274
        CarComponentExhaustZ = &H278

        CarEnginePositionX = &H280
        CarEnginePositionY = &H284
        CarEnginePositionZ = &H288

        EngineSoundVol = &H2B4
        EngineSoundVol2 = &H2BC
        EngineSoundVol3 = &H2C0
        EngineSoundVol4 = &H680
        EngineSoundVol12 = &H684

        EngineSoundFade = &H6F8
        EngineSoundFade2 = &H730

        EngineSoundVol5 = &H688
        EngineSoundVolHighMod2 = &H6B8
        EngineSoundVolHighMod3 = &H6BC
        EngineSoundVolHighMod4 = &H6C0
        EngineSoundVolHighMod5 = &H710

        Unresolved = &H6E8
        SqueakSoundVol = &H764
        CurrentFrictionAmount = &H768 '*float
        SqueakToggle = &H784
        EngineSoundVol13 = &H7D8
        EngineLowSound = &H8C8
        EngineLowReduce = &H8CC

        ''' <summary>
        ''' The four wheel-surface fields are 4 bytes apart, from &amp;HBD4 to &amp;HBE0.
        ''' </summary>
        WheelSurface0 = &HBD4 '*Int16
        WheelSurface1 = &HBD8 '*Int16
        WheelSurface2 = &HBDC
        WheelSurface3 = &HBE0

        RPMSomething = &HC64

        Handbrake = &HF64 '*Bool
        CBoatStruct = &HE18

        IndicatorLeft = &HF6B
        IndicatorRight = &HF6C
        ToggleLongLights = &HFC4

        DoorsHandle = &HFD8
        DoorsCount = &HFDC

        PassengerSeatCount = &H10C0
        GasPedalOn = &H10C8 '*Bool
        StopLightOn = &H10CC '*Bool
        SteerSome = &H10D4
        SteerBias = &H10D8
        CurrentGear = &H10E0
        EngineCurrentRPM = &H10E4
        RPMLockAt = &H10F0
        EngineForward = &H10F4
        EngineHealth = &H10FC
        SoundBurning = &H1100
        CarMilage = &H1118
        GasTankHealth = &H1128

        ''' <summary>
        ''' Each light entry is a single byte, so these offsets step by 1 instead of the 4 used by
        ''' the float fields.
        ''' </summary>
        SetLightsByteFrontRightHeadlightL = &H11E0 '(Universal Bool)
        SetLightsByteFrontRightHeadlightR = &H11E1 '(Universal Bool)
        SetLightsByteTailLightL = &H11E3 '(Universal Bool)
        SetLightsByteTailLightR = &H11E3 '(Universal Bool)
        SetLightsFrontIndicatorL = &H11E4 '(Universal Bool)
        SetLightsRearIndicatorL = &H11E5 '(Universal Bool)
        SetLightsFrontIndicatorR = &H11E6 '(Universal Bool)
        SetLightsRearIndicatorR = &H11E7 '(Universal Bool)
        SetLightTailL = &H11E8 '(Universal Bool)
        SetLightTailR = &H11E9 '(Universal Bool)

        BumperBounciness = &H1208 '*float

        RPMSomething2 = &H1294 'Lowest *float

        LightIntensity = &H1330
        Horn = &H133C
        EngineSmth = &H1344

        VehicleType = &H1354
        CBikeHandlingStruct = &H14B4
        RearWheelsWidth = &H1530 '*float
        Wheel0OffsetZ = &H1528
        Wheel0RealWidth = &H1530
        CHandlingStruct = &H1534
        Wheel0SuspB = &H1538
        Wheel0Friction = &H1548
        Wheel0SuspStif = &H153C
        Wheel0OffsetY = &H1540
        Wheel0SuspC = &H1544
        Wheel0BreakForce = &H154C
        Wheel0ScaleX = &H1560
        Wheel0ScaleY = &H1568
        Wheel0SuspD = &H1570
        ChasisYCenter = &H1574
        Wheel0PositionX = &H1580
        Wheel0SuspensionHeight = &H1588
        Wheel0AxlePos = &H158E
        Wheel0SuspE = &H1590
        Wheel0Pressure = &H1594
        Wheel0CurrentY = &H1598
        Wheel0Rotation = &H159C
        Wheel0Speed = &H15A0

        ''' <summary>
        ''' Three X/Y/Z groups, each starting 16 bytes after the previous one, the same row spacing
        ''' that getRealVector reads.
        ''' </summary>
        Wheel0WorldPosX1 = &H15B0
        Wheel0WorldPosY1 = &H15B4
        Wheel0WorldPosZ1 = &H15B8
        Wheel0WorldPosX2 = &H15C0
        Wheel0WorldPosY2 = &H15C4
        Wheel0WorldPosZ2 = &H15C8
        Wheel0WorldPosX3 = &H15D0
        Wheel0WorldPosY3 = &H15D4
        Wheel0WorldPosZ3 = &H15D8

        Wheel0IntertiaPressure = &H15E4
        Wheel0BlockStrength = &H1678
        Wheel0SuspHealth = &H167C

        ''' <summary>
        ''' Per-wheel blocks repeat every &amp;H170 (368) bytes: OffsetZ sits at &amp;H1528,
        ''' &amp;H1698, &amp;H1808 and &amp;H1978 for wheels 0 to 3, and SuspHealth at &amp;H167C,
        ''' &amp;H17EC, &amp;H195C and &amp;H1ACC.
        ''' </summary>
        Wheel1OffsetZ = &H1698
        Wheel1Diameter = &H169C
        Wheel1RealWidth = &H16A0
        Wheel1CurrentZ = &H1534
        Wheel1SuspB = &H16A8
        Wheel1Friction = &H16B8
        Wheel1SuspStif = &H153C
        Wheel1SkidmarkWidth = &H16A0
        Wheel1SuspSomething = &H16A8
        Wheel1SuspSomething2 = &H16AC
        Wheel1SuspSomething3 = &H16B0
        Wheel1OffsetY = &H16AC
        Wheel1SuspC = &H16B4
        Wheel1ScaleX = &H16D0
        Wheel1ScaleY = &H16D8
        Wheel1SuspD = &H16E0
        Wheel1PositionX = &H16F0
        Wheel1SuspensionHeight = &H16F8
        Wheel1AxlePos = &H16FE
        Wheel1SuspE = &H1700
        Wheel1CurrentY = &H1708
        Wheel1Rotation = &H170C
        Wheel1BlockStrength = &H17E8
        Wheel1WorldPosX1 = &H1720
        Wheel1WorldPosY1 = &H1724
        Wheel1WorldPosZ1 = &H1728
        Wheel1WorldPosX2 = &H172C
        Wheel1WorldPosY2 = &H1730
        Wheel1WorldPosZ2 = &H1734
        Wheel1WorldPosX3 = &H1738
        Wheel1WorldPosY3 = &H173C
        Wheel1WorldPosZ3 = &H173E
        Wheel1SuspHealth = &H17EC
        Wheel2OffsetZ = &H1808
        Wheel2RealWidth = &H1810
        Wheel2CurrentZ = &H16A4
        Wheel2SuspB = &H1818
        Wheel2Friction = &H1828
        Wheel2SuspStif = &H16AC
        Wheel2OffsetY = &H181C
        Wheel2SuspC = &H1824
        Wheel2ScaleX = &H1840
        Wheel2ScaleY = &H1848
        Wheel2SuspD = &H1850
        Wheel2PositionX = &H1860
        Wheel2SuspensionHeight = &H1868
        Wheel2AxlePos = &H186E
        Wheel2SuspE = &H1870
        Wheel2CurrentY = &H1878
        Wheel2Rotation = &H187C
        Wheel2BlockStrength = &H1958
        Wheel2SuspHealth = &H195C
        wheel2WorldPosX1 = &H1890
        wheel2WorldPosY1 = &H1894
        wheel2WorldPosZ1 = &H1898
        wheel2WorldPosX2 = &H189C
        wheel2WorldPosY2 = &H18A0
        wheel2WorldPosZ2 = &H18A4
        wheel2WorldPosX3 = &H18A8
        wheel2WorldPosY3 = &H18AC
        wheel2WorldPosZ3 = &H18B0
        Wheel3OffsetZ = &H1978
        Wheel3RealWidth = &H1980
        Wheel3CurrentZ = &H1814
        Wheel3SuspB = &H1988
        Wheel3Friction = &H1998
        Wheel3SuspStif = &H181C
        Wheel3OffsetY = &H198C
        Wheel3SuspC = &H1994
        Wheel3ScaleX = &H19B0
        Wheel3ScaleY = &H19B8
        Wheel3SuspD = &H19C0
        Wheel3PositionX = &H19D0
        Wheel3SuspensionHeight = &H19D8
        Wheel3AxlePos = &H19DE
        Wheel3SuspE = &H19E0
        Wheel3CurrentY = &H19E8
        Wheel3Rotation = &H19EC
        Wheel3BlockStrength = &H1AC8
        Wheel3SuspHealth = &H1ACC
        ChasisRotate = &H16E0
        Wheel3WorldPosX1 = &H1A00
        wheel3WorldPosY1 = &H1A04
        wheel3WorldPosZ1 = &H1A08
        wheel3WorldPosX2 = &H1A0E
        wheel3WorldPosY2 = &H1A12
        wheel3WorldPosZ2 = &H1A16
        wheel3WorldPosX3 = &H1A1A
        wheel3WorldPosY3 = &H1A1E
        wheel3WorldPosZ3 = &H1A22
    End Enum

    ''' <summary>
    ''' Offsets for bike-specific fields, kept separate from EntityOffset.
    ''' </summary>
    Public Enum BikeOffsets
        RearJumpBelowZero = &H1474
        RearWheelie = &H14A8
        RearWheelStiff = &H14B8
        RearWheelOffZ = &H14C0
        RearSomethin = &H14C4
        RearFriction = &H14C8
        RearBreak = &H14D0
        RearNeutral = &H14CC
        RearBreak2 = &H15E0
        RearGearboxData = &H15E4
        RearSuspensionHealth = &H15FC
        FrontSuspesionPos = &H1630
        FrontSuspesionSens = &H1634
        FrontLeanSomething = &H1638
        FrontBreakSomething = &H163C
        FrontFrictionSomething = &H1640
        FrontLeanSomething2 = &H1644
        FrontSuspensionHealth = &H176C
        FrontSuspensionTireHealth = &H1770
    End Enum

    ''' <summary>
    ''' Members that share a name with an EntityOffset member have the same value, e.g.
    ''' GasTankHealth is &amp;H1128 in both and EngineSoundVol is &amp;H2B4 in both.
    ''' </summary>
    Public Enum VehicleOffset
        EngineSoundVol = &H2B4
        EngineSoundVol2 = &H2BC
        EngineSoundVol3 = &H2C0
        EngineSoundVol4 = &H680
        EngineSoundVol6 = &H684

        EngineSoundVol5 = &H688

        Unresolved = &H6E8
        SpeekSound = &H764
        EngineLowSound = &H8C8
        EngineLowReduce = &H8CC
        SqueekToggle = &H784
        WheelSurface = &HBD4

        RPMSomething = &HC64

        IndicatorLeft = &HF6B
        IndicatorRight = &HF6C
        CurrentGear = &H10E0
        EngineSoundSmt = &H10E4
        RPMLockAt = &H10F0 'Integer
        EngineForward = &H10F4
        SoundBurning = &H1100
        CarMilage = &H1118
        GasTankHealth = &H1128 'Single
        RPMSomething2 = &H1294

        LightIntensity = &H1330
        Horn = &H133C
        EngineSmth = &H1344
    End Enum

End Class
