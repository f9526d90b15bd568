Imports System.Collections.ObjectModel
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native


''' <summary>
''' Holds one recorded line and the drivers that follow it, with per-driver targets kept in arrays
''' indexed by driver ID.
''' </summary>
Public Class BVeh

    Public Name As String = ""

    Public PLAY As Boolean = False
    Public REC As Boolean = False

    Public PATH_DIR As String = "\mbreplay\recordings\"

    ''' <summary>
    ''' REC_POS, REC_HEAD, REC_SPEED and REC_PEDALS are parallel lists that share one point index
    ''' and must stay the same length. Edits and deletions change all four together.
    ''' </summary>
    Public REC_POS As New Collection(Of Vector3)
    Public REC_RXYZ As New Collection(Of Vector3)
    Public REC_TXYZ As New Collection(Of Vector3)


    Public REC_HEAD As New Collection(Of Single)
    Public REC_GAS As New Collection(Of Boolean)
    Public REC_SPEED As New Collection(Of Single)

	Public REC_PEDALS As New Collection(Of PEDALS)


    ''' <summary>
    ''' This is the minimum distance between stored points when recording or importing, and the
    ''' arrival radius in calcCurrentPoint.
    ''' </summary>
    Public REC_DENSITY As Single = 3.0F


    Public LAST_GAS_PEDAL As Single = 0.0F

    Public FROZEN As Boolean = False

    Public PLAYER_CURRENT As Integer = 0

    ''' <summary>
    ''' This is each driver's index into the recorded point lists, indexed by driver ID as in
    ''' DRIVERS.
    ''' </summary>
    Public REC_CURRENT() As Integer = {0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0}

    Public TARGET_SPEED() As Single = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F}


    Public PAUSE_SPEED() As Single = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F}

    Public TARGET_BREAK() As Single = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F}

    Public TARGET_GAS() As Single = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F}

    Private LAST_CHECK() As Integer = {0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0}

    Private LAST_POINT() As Integer = {0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, 0}


    Public TARGETPOS() As Vector3 = {New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
    New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
    New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
    New Vector3, New Vector3, New Vector3}


    Public TARGET_STEER() As Single = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F}

    Public RANDOM_SPEED() As Single = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F}

    Private LAST_OFFSET_POS() As Vector3 = {New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
    New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
    New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
    New Vector3, New Vector3, New Vector3}

    Private LAST_OFFSET_POS1() As Single = {90.0F, 90.0F, 90.0F, 90.0F, 90.0F, _
    90.0F, 90.0F, 90.0F, 90.0F, 90.0F, _
    90.0F, 90.0F, 90.0F, 90.0F, _
    90.0F, 90.0F, 90.0F}

    Private LAST_SPEED() As Single = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F}

    Public REC_TEMP_OFFSET() As Single = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F, 0.0F, 0.0F, 0.0F, _
    0.0F}


    Public TARGET_PREV_POS As New Vector3


    Public LAP_START_OFFSET As Integer = 0

    Public MAX_GAS_OFFSET_X As Single = 15.0F

    Public OVERTAKE_PROBABILITY As Single = 5.0F

    Public BREAK_BEFORE_CRASH As Boolean = True

	Public DRIVERS As New Collection(Of Vehicle)
    Public DRIVERS_ADD As New Collection(Of Integer)
    Public DRIVERS_COUNT As Integer = 0

    Public SPEED_MILTI As Single = 3.0F
    Public BREAK_MULTI As Single = 1.0F

    Public MAX_SPEED As Single = 290.0F

    Public BOT_MODELS() As String = {"", "", "", "", "", _
    "", "", "", "", "", _
    "", "", "", "", "", _
    "", "", "", ""}


    Public PRECISION_HEADING As Single = 45.0F

    Public FRICTION_FRONT_FIX As Single = 6.0F
    Public FRICTION_REAR_FIX As Single = 8.0F

    Public FRIC_MIN As Single = 0.01F


    Public RESULTS As New Score
    Public RESULTS_P As New Score

    Private SPEED_DELAY As Integer = 0
    Private BREAK As Single = 0.0F

    Private INFO_TEXT As DrawString
    Private PLAYER_TEXT As DrawString


    Public AutoTimer As Integer = 0
    Public MIN_AUTO_DISTANCE As Single = 150.0F

    Public MINIMUM_CURVE_SPEED As Single = 90.0F

    Public DRAW_TRACK As Boolean = True
    Public DRAW_SPHERE_SIZE As Single = 0.6F
    Private CHECKPOINTS() As Integer = {0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, _
    0, 0}

    Private TEMP_POINTS As New Collection(Of MissionCheckpoint)

    Public DRAW_COUNT As Integer = 5
    Public SELECTED_SLOTS As Integer = 1

    Public EDITING As Boolean = False

    Private TICK_TIME As Integer = 0

    Public LAST_IMPORT_POS As New Vector3

    Public isCrashPossible() As Boolean = {False, False, False, False, False, _
                                           False, False, False, False, False, _
                                           False, False}
    Public MAX_BREAK As Single = 0.5F
    Private LAST_CAR As Vehicle = Nothing
	Public ONSCREENCHECK_STATE As Boolean = False


    Private SMART_TIME() As Integer = {0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0, 0, 0, 0, 0, _
    0}

	Public SMART_LAST_OFFSET() As Vector3 = {New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
	New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
	New Vector3, New Vector3, New Vector3, New Vector3}

    Public STEER_DISTANCE As Single = 0.6F


	Public ONLY_PLAYER As Boolean = True







    ''' <summary>
    ''' Together with REC_RXYZ and REC_TXYZ, these are filled only by recordPath. exportRecord reads
    ''' them at every REC_TIME index, so they must be as long as REC_TIME when a replay file is built.
    ''' </summary>
    Public REC_VELOCITY As New Collection(Of Vector3)
    Public REC_TIME As New Collection(Of Integer)
    Public REC_STEER As New Collection(Of Single)
    Public REC_START_TIME As Integer = 0
    Public IS_EXPORTING As Boolean = False


    ''' <summary>
    ''' PATH_FILE gets 3001 entries (0 To 3000), so any slot index up to 3000 can be read.
    ''' </summary>
    Public Sub New()
        Dim i As Integer
        For i = 0 To 3000
            PATH_FILE.Add("1")
        Next
        INFO_TEXT = New DrawString
        INFO_TEXT.TextScaleHeight = 0.33
        INFO_TEXT.TextScaleWidth = 0.24
        INFO_TEXT.Font = 0

        PLAYER_TEXT = New DrawString
        PLAYER_TEXT.TextScaleHeight = 0.33
        PLAYER_TEXT.TextScaleWidth = 0.24
        PLAYER_TEXT.Font = 0
    End Sub


    Public Function getVehicle(Optional ByVal ID As Integer = 0) As Vehicle
        If (DRIVERS.Count > ID AndAlso (Game.Exists(DRIVERS(ID)))) Then


            Return DRIVERS.Item(ID)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' DRIVERS_ADD stays index-aligned with DRIVERS. It keeps the memory address captured when the
    ''' vehicle is added, and every memory read and write uses it.
    ''' </summary>
    Public Sub addVehicle(ByVal veh As GTA.Vehicle)
        Dim iAddressable As GTA.base.iAddressableObject = veh
        DRIVERS.Add(veh)
        DRIVERS_ADD.Add(iAddressable.MemoryAddress)
        DRIVERS_COUNT = DRIVERS.Count
        ' A new driver starts at LAP_START_OFFSET, not at point 0.
        REC_CURRENT(DRIVERS.Count - 1) = LAP_START_OFFSET

    End Sub

    ''' <summary>
    ''' Only the counts change. DRIVERS is untouched, so DRIVERS_COUNT can differ from DRIVERS.Count
    ''' until the next addVehicle.
    ''' </summary>
    Public Sub setNumberOfBots(ByVal Num As Integer)

        InterCom.MAX_DRIVERS = Num
        DRIVERS_COUNT = Num

    End Sub

    Public Sub Release()

        EDITING = False

        For Each x As MissionCheckpoint In TEMP_POINTS
            x.Delete()
        Next

        TEMP_POINTS.Clear()

        Dim i = 0
        Dim veh As Vehicle
		For Each veh In DRIVERS
			If (Game.Exists(veh)) Then
				' The player's own vehicle is kept even if it was a driver. The other drivers'
				' vehicles are deleted.
				If (veh <> Game.LocalPlayer.Character.CurrentVehicle) Then
					veh.Delete()
				End If
				veh = Nothing
				REC_POS.Clear()
				REC_RXYZ.Clear()
				REC_TXYZ.Clear()
				REC_CURRENT(i) = 0
				PLAYER_CURRENT = 0
			End If
			i += 1

		Next



        DRIVERS.Clear()
        DRIVERS_COUNT = 0
        DRIVERS_ADD.Clear()


        ' The per-driver arrays are replaced with new ones, not cleared in place. RESULTS is reset
        ' below, but RESULTS_P is kept.
        REC_CURRENT = {0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0}

        TARGET_SPEED = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F}

        TARGET_BREAK = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F}
        TARGET_GAS = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F}
        LAST_CHECK = {0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0}

        LAST_POINT = {0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, 0}


        TARGETPOS = {New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
        New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
        New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
        New Vector3, New Vector3, New Vector3}
        TARGET_PREV_POS = New Vector3

        TARGET_STEER = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F}

        REC_GAS.Clear()
        REC_HEAD.Clear()
        REC_PEDALS.Clear()
        REC_POS.Clear()
        REC_RXYZ.Clear()
        REC_TXYZ.Clear()
        REC_SPEED.Clear()
        LAST_SPEED = {0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F, 0.0F, 0.0F, _
        0.0F, 0.0F, 0.0F, 0.0F}

        LAST_OFFSET_POS = {New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
        New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
        New Vector3, New Vector3, New Vector3, New Vector3, New Vector3, _
        New Vector3, New Vector3, New Vector3}
        LAST_OFFSET_POS1 = {90.0F, 90.0F, 90.0F, 90.0F, 90.0F, _
       90.0F, 90.0F, 90.0F, 90.0F, 90.0F, _
       90.0F, 90.0F, 90.0F, 90.0F, _
       90.0F, 90.0F, 90.0F}

        REC_VELOCITY.Clear()
        REC_TIME.Clear()
        REC_STEER.Clear()
        BOT_MODELS = {"", "", "", "", "", "", "", "", "", "", _
              "", "", "", ""}

        RESULTS = New Score
    End Sub

    ''' <summary>
    ''' Returns silently when there are no points or ID's point is out of range.
    ''' </summary>
    Public Sub teleportToStartLine(ByVal ID As Integer)

        If (REC_POS.Count = 0 Or REC_POS.Count <= REC_CURRENT(ID)) Then
            Return
        End If

        If (GTA.Game.LocalPlayer.Character.isSittingInVehicle()) Then
            If (DRIVERS.Count > 0) Then
                GTA.Game.LocalPlayer.Character.CurrentVehicle.Position = REC_POS(REC_CURRENT(ID))
                GTA.Game.LocalPlayer.Character.CurrentVehicle.Heading = REC_HEAD(REC_CURRENT(ID))

                PLAYER_CURRENT = REC_CURRENT(ID)
            Else
                ' With no drivers the player goes to LAP_START_OFFSET, reset to 0 if past the end,
                ' but PLAYER_CURRENT still comes from REC_CURRENT(ID).
                If (LAP_START_OFFSET >= REC_POS.Count) Then
                    LAP_START_OFFSET = 0
                End If
                GTA.Game.LocalPlayer.Character.CurrentVehicle.Position = REC_POS(LAP_START_OFFSET)
                GTA.Game.LocalPlayer.Character.CurrentVehicle.Heading = REC_HEAD(LAP_START_OFFSET) + 90.0F
                PLAYER_CURRENT = REC_CURRENT(ID)
            End If
            GTA.Game.Console.Print("CURRENT CAR")

        Else
            GTA.Game.LocalPlayer.Character.Position = REC_POS(REC_CURRENT(ID))
            GTA.Game.LocalPlayer.Character.Heading = REC_HEAD(REC_CURRENT(ID))

            PLAYER_CURRENT = REC_CURRENT(ID)
            GTA.Game.Console.Print("CURRENT PED")
        End If
        debugThis("" & REC_CURRENT(ID) & " " & LAP_START_OFFSET, "")

    End Sub

    ''' <summary>
    ''' PointsCount 1 changes only the current point, without a range check. Larger counts walk back
    ''' from the current point.
    ''' </summary>
    Public Sub setCurrentBreak(ByVal ID As Integer, ByVal val As Single, ByVal PointsCount As Integer)

        If (PointsCount = 1) Then
            REC_PEDALS(REC_CURRENT(ID)).setBreak(val)
            debugThis("Setting break pedal to " & val, "")
        Else

            If (REC_PEDALS.Count > REC_CURRENT(ID) - PointsCount And REC_CURRENT(ID) - PointsCount >= 0) Then
                Dim i As Integer
                ' Example: current 40 and PointsCount 5 change points 40 to 36. Current 3 with
                ' count 5 changes nothing, because of the guard.
                For i = REC_CURRENT(ID) To REC_CURRENT(ID) - PointsCount + 1 Step -1
                    REC_PEDALS(i).setBreak(val)
                    debugThis("Setting multiple break pedal to " & val, "")
                Next
            End If


        End If

    End Sub

    Public Sub setCurrentSpeed(ByVal ID As Integer, ByVal val As Single, ByVal PointsCount As Integer)

        If (PointsCount = 1) Then
            REC_SPEED.Item(REC_CURRENT(ID)) = val
            debugThis("Setting speed to: " & val, "")
        Else

            ' The guard checks REC_PEDALS but writes REC_SPEED, which relies on the two lists
            ' having equal length.
            If (REC_PEDALS.Count > REC_CURRENT(ID) - PointsCount And REC_CURRENT(ID) - PointsCount >= 0) Then
                Dim i As Integer
                For i = REC_CURRENT(ID) To REC_CURRENT(ID) - PointsCount + 1 Step -1
                    REC_SPEED(i) = val
                    debugThis("Setting multi speed to: " & val, "")
                Next
            End If


        End If

    End Sub


    Public Sub setCurrentGas(ByVal ID As Integer, ByVal val As Single, ByVal PointsCount As Integer)
        ' TARGET_GAS is set so the driver uses the value at once, without waiting for resetPoints.
        TARGET_GAS(ID) = val
        If (PointsCount = 1) Then
            REC_PEDALS(REC_CURRENT(ID)).setGas(val)
            debugThis("Setting gas to: " & REC_PEDALS(REC_CURRENT(ID)).Gas, "")
        Else

            If (REC_PEDALS.Count > REC_CURRENT(ID) - PointsCount And REC_CURRENT(ID) - PointsCount >= 0) Then
                Dim i As Integer
                For i = REC_CURRENT(ID) To REC_CURRENT(ID) - PointsCount + 1 Step -1
                    REC_PEDALS(i).setGas(val)
                    debugThis("Setting multi gas to: " & REC_PEDALS(REC_CURRENT(ID)).Gas, "")
                Next
            End If

        End If
    End Sub

    Public Sub setMaxSpeed(ByVal e As GTA.ParameterCollection)
        If (e.Count > 0) Then
            If (IsNumeric(e.Item(0))) Then
                MAX_SPEED = Single.Parse(e.Item(0))
                debugThis("MAX SPEED AT " & MAX_SPEED, "")
            End If
        End If
    End Sub

    Public Sub setCurrentPoint(ByVal e As Integer)
        If (REC_POS.Count > e) Then
            Dim i As Integer = e
            ' Point 0 is rejected. Every driver and the player move to the same point.
            If (i > 0 And i < REC_POS.Count) Then
                Dim x As Integer
                For x = 0 To DRIVERS.Count - 1
                    REC_CURRENT(x) = i
                Next
                PLAYER_CURRENT = i
            End If
        End If
    End Sub


    ''' <summary>
    ''' Every REC_CURRENT up to DRIVERS_COUNT must be a valid index into the recording, or this
    ''' throws.
    ''' </summary>
    Public Sub resetPoints()


        Dim x As Integer
        For x = 0 To DRIVERS_COUNT - 1
            TARGETPOS(x) = REC_POS.Item(REC_CURRENT(x))
            TARGET_SPEED(x) = REC_SPEED.Item(REC_CURRENT(x))
            TARGET_BREAK(x) = REC_PEDALS.Item(REC_CURRENT(x)).Break
            TARGET_GAS(x) = REC_PEDALS.Item(REC_CURRENT(x)).Gas

        Next
    End Sub

    ''' <summary>
    ''' The point is removed from the four parallel lists only. The recorded vectors, times and
    ''' steering are not touched.
    ''' </summary>
    Public Sub deleteCurrent(ByVal ID As Integer)
        If (REC_CURRENT(ID) >= REC_POS.Count Or REC_CURRENT(ID) < 0) Then
            Return
        End If
        REC_SPEED.RemoveAt(REC_CURRENT(ID))
        REC_POS.RemoveAt(REC_CURRENT(ID))
        REC_HEAD.RemoveAt(REC_CURRENT(ID))
        REC_PEDALS.RemoveAt(REC_CURRENT(ID))

        ' Removing the last point moves the index to the new last one, or to -1 when the list
        ' becomes empty.
        If (REC_POS.Count <= REC_CURRENT(ID)) Then
            REC_CURRENT(ID) = REC_POS.Count - 1
        End If

        debugThis("REMOVING POINT at " & REC_CURRENT(ID), "")
    End Sub

    ''' <summary>
    ''' A driver is stuck if it has reached no new point for 10 s or its speed is exactly 0. Calling
    ''' this restarts the 10 s timer whenever the point has changed.
    ''' </summary>
    Public Function isStuck(ByVal Id As Integer) As Boolean
        If (FROZEN) Then
            Return False
        End If
        Dim stuck = False
        If (LAST_POINT(Id) <> REC_CURRENT(Id)) Then
            LAST_POINT(Id) = REC_CURRENT(Id)
            LAST_CHECK(Id) = getTimerA()

        End If
        If ((getTimerA - LAST_CHECK(Id) > 10000) Or DRIVERS(Id).Speed = 0.0F) Then
			stuck = True
        End If
        Return stuck
    End Function

    ''' <summary>
    ''' Any speed under 5 counts as stuck. LAST_SPEED keeps the last speed of 5 or more, which is
    ''' later used to restore speed.
    ''' </summary>
    Public Function isReallyStuck(ByVal id As Integer) As Boolean
        If (FROZEN) Then
            Return False
        End If

        If (DRIVERS(id).Speed = 0.0F Or DRIVERS(id).Speed < 5) Then
            Return True
        Else
            LAST_SPEED(id) = DRIVERS(id).Speed
        End If
        Return False
    End Function

    ''' <summary>
    ''' This skips the driver ahead at most once per second. AutoTimer is shared by all drivers of
    ''' this instance, so only one driver moves per second.
    ''' </summary>
    Public Sub autoDrive(ByVal id As Integer)
        If (FROZEN) Then
            Return
        End If
        ' The target speed is converted from km/h to distance per second. Example: 108 km/h gives
        ' 30.
        Dim stepDistance As Single = TARGET_SPEED(id) / 3.6
        If (AutoTimer < getTimerA) Then
            AutoTimer = getTimerA() + 1000
            If (stepDistance < DRIVERS(id).Position.DistanceTo(TARGETPOS(id))) Then
                stepDistance = DRIVERS(id).Position.DistanceTo(TARGETPOS(id))

            End If

            If (DRIVERS(id).Position.DistanceTo(TARGETPOS(id)) <= stepDistance) Then

                ' At the end of the recording the driver wraps to point 10, or to point 0 when the
                ' recording has no point 10.
                If (REC_CURRENT(id) + 1 < REC_POS.Count) Then
                    REC_CURRENT(id) += 1
                Else
                    REC_CURRENT(id) = If(REC_POS.Count > 10, 10, 0)
                End If
                LAST_SPEED(id) = REC_SPEED(REC_CURRENT(id)) / 3.6

                ' The driver is placed on the new point only while the player is behind it.
                ' Otherwise it is warped behind the player.
                If (PLAYER_CURRENT < REC_CURRENT(id)) Then

                    DRIVERS(id).Position = REC_POS(REC_CURRENT(id))
                Else
                    debugThis("warping from " & REC_CURRENT(id), "")

                    warpBehind(id)
                End If

            End If
        End If
    End Sub


    Public Sub PlayRecordingNow(ByVal ID As Integer)

        If (REC_POS.Count = 0 Or REC_POS.Count <= REC_CURRENT(ID)) Then
            Return
        End If

        Dim Driver As GTA.Vehicle = getVehicle(ID)
        If (Driver Is Nothing) Then
            Return
        End If

        Dim VEHICLE_TYPE = MemBiter.Functions.GetInt(CVehicle.EntityOffset.VehicleType, DRIVERS_ADD.Item(ID))

		Dim localOffsetPos = Driver.GetOffset(TARGETPOS(ID))

        If (DRIVERS.Count = 0) Then
            Return
        End If
        If (FROZEN) Then
            If (getMouseWheel() < 0 And Game.LocalPlayer.Character.isSittingInVehicle()) Then

            ElseIf (getMouseWheel() > 0) Then

            End If
        End If

        If (Game.Exists(Driver)) Then

            Dim isOnScreen As Boolean = False

            ' With ONSCREENCHECK_STATE off, isOnScreen stays False, so every driver counts as
            ' off-screen and the auto-drive branches below depend only on camera distance and
            ' timers.
            If (ONSCREENCHECK_STATE) Then
                isOnScreen = Native.Function.Call(Of Boolean)("IS_CAR_ON_SCREEN", New Parameter() {Driver})
            End If

            ' isOnScreen is only true when ONSCREENCHECK_STATE is on, so otherwise this never
            ' fires. Setting LAST_CAR here limits the speed restore to once per change of the
            ' player's vehicle.
            If (isReallyStuck(ID) And isOnScreen And LAST_SPEED(ID) > 0 And (Not LAST_CAR Is Game.LocalPlayer.Character.CurrentVehicle)) Then
                LAST_CAR = Game.LocalPlayer.Character.CurrentVehicle
                Driver.Speed = LAST_SPEED(ID)
            End If

            If (Not FROZEN) Then
                Driver.FreezePosition = False


            End If

            ' An off-screen driver far from the camera that has reached no new point for 5 s gets
            ' its last moving speed back and jumps ahead. The Return skips braking and steering
            ' for this frame.
            If (isOnScreen = False And Not FROZEN And (getTimerA() - LAST_CHECK(ID) > 5000) And Game.CurrentCamera.Position.DistanceTo(TARGETPOS(ID)) > MIN_AUTO_DISTANCE) Then

                LAST_CHECK(ID) = getTimerA

                If (Driver.isOnAllWheels) Then
                    Driver.Speed = LAST_SPEED(ID)
                End If

                autoDrive(ID)
                Game.DisplayText("trying auto drive 2 ")
                Return
            End If
            ' This runs every frame while the driver is off-screen and far away, but autoDrive
            ' acts at most once per second through AutoTimer.
            If (isOnScreen = False And Game.CurrentCamera.Position.DistanceTo(TARGETPOS(ID)) > MIN_AUTO_DISTANCE) Then

                autoDrive(ID)
                Game.DisplayText("trying auto drive 3 ")

            End If


            ' isStuck also refreshes LAST_POINT and LAST_CHECK when the point changes, and VB's
            ' And evaluates every operand, so a driver that just reached a new point fails the
            ' 5-second test in the same condition.
            If (isStuck(ID) And (getTimerA() - LAST_CHECK(ID) > 5000) And Not FROZEN And Game.CurrentCamera.Position.DistanceTo(TARGETPOS(ID)) > MIN_AUTO_DISTANCE) Then

                Game.Console.Print("STUCK for " & (getTimerA() - LAST_CHECK(ID)) & "ms " & Driver.Color.ToString())

                ' The driver is warped only when the player is further along the recording. A
                ' driver ahead of the player is just nudged by autoDrive.
                If (PLAYER_CURRENT > REC_CURRENT(ID)) Then
                    warpBehind(ID)
                End If
                If (Driver.isOnAllWheels) Then
                    Driver.Speed = LAST_SPEED(ID)
                End If

                ' Resetting LAST_CHECK makes the next stuck recovery wait another 5 s.
                LAST_CHECK(ID) = getTimerA
                autoDrive(ID)
                Game.DisplayText("trying auto drive 4 ")


            End If

            Dim driverAddress As Integer = DRIVERS_ADD.Item(ID)

            Dim Ped As GTA.Ped
            Ped = Driver.GetPedOnSeat(VehicleSeat.Driver)
            ' The pedal and steering actions below need a driver ped, so a car without one gets no
            ' control this frame.
            If (Not Game.Exists(Ped)) Then
                Return
            End If
            Dim CURRENT_FRICTION As Single = MemBiter.Functions.GetFloat(CVehicle.EntityOffset.CurrentFrictionAmount, driverAddress)
            ' Friction values are written only when VEHICLE_TYPE is 0. FRICTION_FRONT_FIX
            ' and FRICTION_REAR_FIX are used while CURRENT_FRICTION is above FRIC_MIN, and 4
            ' otherwise.
            If (VEHICLE_TYPE = 0) Then

                If (CURRENT_FRICTION > FRIC_MIN) Then

                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel0Friction, driverAddress, FRICTION_FRONT_FIX)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel2Friction, driverAddress, FRICTION_FRONT_FIX)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel1Friction, driverAddress, FRICTION_REAR_FIX)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel3Friction, driverAddress, FRICTION_REAR_FIX)

                Else

                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel0Friction, driverAddress, 4)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel2Friction, driverAddress, 4)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel1Friction, driverAddress, 4)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel3Friction, driverAddress, 4)

                End If

            End If
            ' While N or M is held, every driver processed this frame gets 2 written to the front
            ' or rear pair, after the values above.
            If (Game.isKeyPressed(Keys.N)) Then
                MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel0Friction, driverAddress, 2)
                MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel2Friction, driverAddress, 2)

            End If
            If (Game.isKeyPressed(Keys.M)) Then
                MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel1Friction, driverAddress, 2)
                MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel3Friction, driverAddress, 2)

            End If


            Dim IS_CRASHED As Boolean = MemBiter.Functions.GetByte(CEntity.EntityOffset.HasCollidedWithAnything, driverAddress) <> 0
            Dim COLLIDED_WITH_ADDRESS As Integer = MemBiter.Functions.GetInt(CEntity.EntityOffset.LastCollidedEntity, driverAddress)
            Dim COLLIDED_CLASS As CEntity.EntityType

            If (COLLIDED_WITH_ADDRESS > 0 And IS_CRASHED) Then
                COLLIDED_CLASS = MemBiter.Functions.GetByte(CEntity.EntityOffset.EntityType, COLLIDED_WITH_ADDRESS)
                If (COLLIDED_CLASS = CEntity.EntityType.World And Driver.Speed * 3.6 > 30) Then


                End If
            End If
            Dim isOvertake As Boolean = False

            Dim ONSCREEN_SPEED_PHYSICS As Integer

            If (MemBiter.Functions.GetFloat(CVehicle.EntityOffset.CurrentFrictionAmount, driverAddress) = 0.0F) Then

                ' And binds tighter than Or, so this reads as: below target speed, or (gas wanted
                ' and target within MAX_GAS_OFFSET_X sideways and heading error under
                ' PRECISION_HEADING).
                If (Driver.Speed * 3.6 <= TARGET_SPEED(ID) Or TARGET_GAS(ID) > 0 And Math.Abs(localOffsetPos.X) < MAX_GAS_OFFSET_X And REC_HEAD(REC_CURRENT(ID)) - DRIVERS(ID).Heading < PRECISION_HEADING) Then

                    Native.Function.Call("TASK_CAR_TEMP_ACTION", New Parameter() {Driver.GetPedOnSeat(VehicleSeat.Driver), Driver, 23, 1})


                ElseIf (Driver.Speed * 3.6 >= TARGET_SPEED(ID) Or TARGET_GAS(ID) = 0.0F Or MemBiter.Functions.GetFloat(CVehicle.EntityOffset.CurrentFrictionAmount, driverAddress) = -1.0F) Then
                    Native.Function.Call("TASK_CAR_TEMP_ACTION", New Parameter() {Driver.GetPedOnSeat(VehicleSeat.Driver), Driver, 23, 1})

                    If REC_HEAD(REC_CURRENT(ID)) - DRIVERS(ID).Heading > 30 Then

                    End If
                End If
            End If

            If ((Driver.Speed * 3.6 >= MAX_SPEED) Or (MemBiter.Functions.GetFloat(CVehicle.EntityOffset.CurrentFrictionAmount, driverAddress) > 0.01 Or (TARGET_GAS(ID) = 0 And TARGET_BREAK(ID) > 0))) Then
                isOvertake = False
                Game.DisplayText("too fast")

                MemBiter.Functions.SetFloat(4336, driverAddress, 0.1F)
                MemBiter.Functions.SetFloat(4324, driverAddress, 0.2F)

                ONSCREEN_SPEED_PHYSICS = CInt(MemBiter.Functions.GetFloat(4340, driverAddress))


            ElseIf (Driver.Speed < TARGET_SPEED(ID) And TARGET_BREAK(ID) > 0) Then
                isOvertake = False
                TARGET_BREAK(ID) = 0

            End If
            If (SPEED_DELAY > getTimerA() Or GTA.Game.isGameKeyPressed(GTA.GameKey.MoveDown)) Then

            End If

            If (isCrashPossible(ID) = True) Then

            End If

            If ((Game.isKeyPressed(Keys.W))) Then

            End If

            If ((Game.isKeyPressed(Keys.S))) Then

            End If
            ' Braking needs a recorded brake value and more than 20 km/h, so a slow driver is
            ' never braked to a halt.
            If ((TARGET_BREAK(ID) > 0 Or isOvertake) And Driver.Speed * 3.6 > 20) Then

                Game.DisplayText("BREAK")

                MemBiter.Functions.SetFloat(4300, driverAddress, 1.0F)
                Dim FINAL_BREAK = TARGET_BREAK(ID) / BREAK_MULTI
                If (FINAL_BREAK > 0) Then
                    FINAL_BREAK = 0
                End If
                ONSCREEN_SPEED_PHYSICS = CInt(MemBiter.Functions.GetFloat(4340, driverAddress))
                ' BREAK ramps by 0.1 per frame. With MAX_BREAK 0.5 it goes 0.1 to 0.5, can reach
                ' about 0.6 for one frame, then is clamped back to 0.5. It is one field shared by
                ' all drivers of this instance.
                If (BREAK <= MAX_BREAK) Then
                    BREAK += 0.1
                Else
                    BREAK = MAX_BREAK
                End If
                blockWheels(driverAddress, BREAK)
            Else
                ' Releasing drops the brake to zero at once rather than ramping down.
                BREAK = 0.0F
                blockWheels(driverAddress, 0.0F)
            End If
            If (Driver.GetOffset(TARGETPOS(ID)).Y < 5) Then

            End If
            Dim localPosOffset As Vector3 = Driver.GetOffset(TARGETPOS(ID))
            Dim doPathfind As Boolean = True
            ' These turns only happen when the target is more than 2 units behind the car. The
            ' side is chosen from the sign of X, and at X exactly 0 no action is issued.
            If (localPosOffset.Y <= -2.0) Then

                If (localPosOffset.X < 0) Then
                    Native.Function.Call("TASK_CAR_TEMP_ACTION", New Parameter() {Driver.GetPedOnSeat(VehicleSeat.Driver), Driver, 14, 1})


                ElseIf (localPosOffset.X > 0) Then
                    Native.Function.Call("TASK_CAR_TEMP_ACTION", New Parameter() {Driver.GetPedOnSeat(VehicleSeat.Driver), Driver, 13, -1})


                End If

                If (localPosOffset.Y < -9.0 And REC_CURRENT(ID) + 1 < REC_POS.Count) Then

                End If
            End If
            If (doPathfind) Then
                PathFind(ID)
            End If


            If (Driver.CurrentRPM < 0.93 And MemBiter.Functions.GetFloat(CVehicle.EntityOffset.CurrentFrictionAmount, driverAddress) < 0.01) Then

            End If

        End If

        If (REC) Then

        End If

    End Sub

    Public Sub warpBehind(Optional ByVal ID As Integer = 0)
        If (DRIVERS.Count <= ID Or FROZEN = True) Then
            Return
        End If

        If (Game.Exists(DRIVERS(ID))) Then
            If (DRIVERS(ID).Health <= 0 Or DRIVERS(ID).PetrolTankHealth <= 0.0F Or DRIVERS(ID).EngineHealth <= 0.0F) Then
                Return
            End If

            If (REC_POS.Count > REC_CURRENT(ID) And REC_CURRENT(ID) > 0) Then

                FROZEN = True

                Dim dist = getRandomIntegerInRange(30, 50)


                If (REC_CURRENT(ID) > PLAYER_CURRENT And RESULTS.Laps(ID) = RESULTS_P.Laps(0)) Then

                End If
                ' Example: PLAYER_CURRENT 120 and dist 40 give DEST 80. PLAYER_CURRENT 20 gives
                ' dist 0, so the driver lands on the player's own point.
                If (PLAYER_CURRENT - dist < 0) Then
                    dist = 0
                End If
                Dim DEST = PLAYER_CURRENT - dist
                If (DEST < 0) Then

                    DEST = REC_POS.Count - dist
                End If
                ' If another vehicle is within 10 units of the point, the driver is shifted 7
                ' units along heading minus 90 degrees to avoid landing on it.
                Dim nearbyCar = World.GetClosestVehicle(REC_POS(DEST), 10.0F)
                If (Game.Exists(nearbyCar)) Then
                    DRIVERS(ID).Position = REC_POS(DEST) - Helper.HeadingToDirection(REC_HEAD(DEST) - 90) * 7.0F
                Else
                    DRIVERS(ID).Position = REC_POS(DEST)
                End If

                DRIVERS(ID).Heading = REC_HEAD(DEST)
                ' Speed is in units per second, and elsewhere Speed times 3.6 is treated as km/h,
                ' so 20 is about 72 km/h.
                DRIVERS(ID).Speed = 20
                REC_CURRENT(ID) = DEST

                FROZEN = False
                Game.Console.Print("PLAYER: " & PLAYER_CURRENT)
            End If
        End If

    End Sub

    Public Function isDangerousCurveAhead(ByVal ID As Integer) As Boolean


        Dim Driver As GTA.Vehicle = DRIVERS(ID)
        Dim DISTANCE = 10
        If (REC_POS.Count > REC_CURRENT(ID) + DISTANCE) Then
            If (Math.Abs(REC_HEAD(REC_CURRENT(ID)) - REC_HEAD(REC_CURRENT(ID) + DISTANCE)) > 60.0F) Then

                Return True
            End If
        End If
        Return False
    End Function


    ''' <summary>
    ''' Power 0 releases. For other values the branch depends on the VehicleType byte. In the second
    ''' branch the first pair gets half the power: Power 0.5 writes 0.25 and 0.5.
    ''' </summary>
    Public Sub blockWheels(ByVal address As Integer, ByVal Power As Single)

        If (MemBiter.Functions.GetByte(CVehicle.EntityOffset.VehicleType, address) = 1) Then
            If (Power = 0) Then

                MemBiter.Functions.SetFloat(5328, address, 1.0F)
                MemBiter.Functions.SetFloat(5324, address, -1.0F)
            Else

                MemBiter.Functions.SetFloat(5328, address, -1.0F)
                MemBiter.Functions.SetFloat(5324, address, 1.0F)

            End If
        Else
            MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel0BlockStrength, address, Power / 2)
            MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel2BlockStrength, address, Power / 2)

            MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel1BlockStrength, address, Power)
            MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel3BlockStrength, address, Power)

        End If
    End Sub

    ''' <summary>
    ''' Steering follows the sideways offset of the target. Positive X steers negative and negative
    ''' X steers positive, in steps of 0.01, or 0.06 beyond 3 units, clamped to plus or minus 0.5.
    ''' Example: from 0 with X over 3, nine frames give -0.54, which is clamped to -0.5.
    ''' </summary>
    Public Sub PathFind(Optional ByVal ID As Integer = 0)

        If (DRIVERS.Count <= ID) Then
            Return
        End If

        If (Game.Exists(DRIVERS(ID))) Then
            Dim driverAddress = DRIVERS_ADD.Item(ID)
            Dim TARGET_OFFSET_X = DRIVERS(ID).GetOffset(TARGETPOS(ID)).X
            Dim TARGET_OFFSET_Y = DRIVERS(ID).GetOffset(TARGETPOS(ID)).Y
            Dim X As Vector3 = DRIVERS(ID).Position
            Dim temp As Vector3 = TARGETPOS(ID)
            Dim ang = angleBetween(X, temp)



            If (TARGET_OFFSET_X > STEER_DISTANCE) Then
                TARGET_STEER(ID) -= 0.01
                If (TARGET_OFFSET_X > 3) Then
                    TARGET_STEER(ID) -= 0.05
                End If

                If (TARGET_STEER(ID) < -0.5) Then
                    TARGET_STEER(ID) = -0.5F
                End If
                ' The value goes through a text round trip, and the memory write happens only when
                ' that parse succeeds.
                If (Single.TryParse(TARGET_STEER(ID), TARGET_STEER(ID))) Then
                    MemBiter.Functions.SetFloat(4312, driverAddress, TARGET_STEER(ID))
                End If

            ElseIf (TARGET_OFFSET_X < -STEER_DISTANCE) Then
                TARGET_STEER(ID) += 0.01
                If (TARGET_OFFSET_X < -3) Then
                    TARGET_STEER(ID) += 0.05
                End If

                If (TARGET_STEER(ID) > 0.5) Then
                    TARGET_STEER(ID) = 0.5F
                End If
                If (Single.TryParse(TARGET_STEER(ID), TARGET_STEER(ID))) Then

                    MemBiter.Functions.SetFloat(4312, driverAddress, TARGET_STEER(ID))

                End If


            Else
                ' Inside the dead band of STEER_DISTANCE, TARGET_STEER only steps 0.2 toward zero,
                ' while 0 is written to memory at once. A later correction resumes from the
                ' remaining TARGET_STEER.
                If (TARGET_STEER(ID) > 0) Then
                    TARGET_STEER(ID) -= 0.2

                End If

                If (TARGET_STEER(ID) < 0) Then
                    TARGET_STEER(ID) += 0.2

                End If

                If ((TARGET_STEER(ID) > 0 And TARGET_STEER(ID) <= 0.2) Or (TARGET_STEER(ID) > -0.2 And TARGET_STEER(ID) < 0)) Then
                    TARGET_STEER(ID) = 0.0F
                End If
                MemBiter.Functions.SetFloat(4312, driverAddress, 0.0F)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only driver 0 draws. The trail shows up to DRAW_COUNT points ending at the current point and
    ''' walking backwards, the same range the multi-point setters edit.
    ''' </summary>
    Public Sub drawTrack(ByVal ID As Integer)


        If (DRAW_TRACK) Then

            If (ID > 0) Then
                Return
            End If
            If (REC_POS.Count <= REC_CURRENT(ID)) Then
                Return
            End If
            ' DRAW_COUNT is raised to SELECTED_SLOTS so every selected point is drawn.
            Dim t = SELECTED_SLOTS
            If (DRAW_COUNT < SELECTED_SLOTS) Then
                DRAW_COUNT = SELECTED_SLOTS
            End If
            If (TARGET_BREAK(ID) <> 0.0F) Then

                Dim targetScreenPos = GetScreenPositionFromWorldCoordinate(TARGETPOS(ID))

                If (Game.CurrentCamera.isSphereVisible(TARGETPOS(ID), DRAW_SPHERE_SIZE) And TARGETPOS(ID).DistanceTo(Game.CurrentCamera.Position) < 157) Then
                    If (targetScreenPos.X > 50 And targetScreenPos.X < (Game.Resolution.Width - 50)) Then
                        INFO_TEXT.PositionX = targetScreenPos.X
                        INFO_TEXT.PositionY = targetScreenPos.Y
                        INFO_TEXT.WrapText = False
                        INFO_TEXT.Text = "C:" & REC_CURRENT(ID)
                        INFO_TEXT.Font = 0
                        INFO_TEXT.DrawText()
                    End If
                End If

                Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {TARGETPOS(ID).X, TARGETPOS(ID).Y, TARGETPOS(ID).Z, (DRAW_SPHERE_SIZE * 2),
                                                                                100, 30, 255})


                If (EDITING) Then
                    debugThis("C:" & REC_CURRENT(ID) & " Break: " & TARGET_BREAK(ID) & "  Gas: " & TARGET_GAS(ID) & " Spd: " & TARGET_SPEED(ID), "")

                End If


            Else


                Dim targetScreenPos = GetScreenPositionFromWorldCoordinate(TARGETPOS(ID))
                If (Game.CurrentCamera.isSphereVisible(TARGETPOS(ID), DRAW_SPHERE_SIZE) And TARGETPOS(ID).DistanceTo(Game.CurrentCamera.Position) < 157) Then
                    If (targetScreenPos.X > 50 And targetScreenPos.X < (Game.Resolution.Width - 50)) Then
                        INFO_TEXT.PositionX = targetScreenPos.X
                        INFO_TEXT.PositionY = targetScreenPos.Y
                        INFO_TEXT.WrapText = False
                        INFO_TEXT.Font = 0
                        INFO_TEXT.Text = "C:" & REC_CURRENT(ID)
                        INFO_TEXT.DrawText()
                    End If
                End If

                Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {TARGETPOS(ID).X, TARGETPOS(ID).Y, TARGETPOS(ID).Z, (DRAW_SPHERE_SIZE * 2),
                                                                                100, 30, 255})

                If (EDITING) Then
                    debugThis("C:" & REC_CURRENT(ID) & " Break: " & TARGET_BREAK(ID) & "  Gas: " & TARGET_GAS(ID) & " Spd: " & TARGET_SPEED(ID), "")
                End If

            End If

            ' The player's point is red for brake, pink for handbrake, green for gas, and blue
            ' otherwise.
            If (REC_POS.Count > PLAYER_CURRENT) Then


                If (REC_PEDALS(PLAYER_CURRENT).Break > 0) Then

                    Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {REC_POS(PLAYER_CURRENT).X, REC_POS(PLAYER_CURRENT).Y, REC_POS(PLAYER_CURRENT).Z, DRAW_SPHERE_SIZE,
                                                                                    255, 0, 0})

                ElseIf (REC_PEDALS(PLAYER_CURRENT).HandBreak > 0) Then

                    Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {REC_POS(PLAYER_CURRENT).X, REC_POS(PLAYER_CURRENT).Y, REC_POS(PLAYER_CURRENT).Z,
                                                                                     DRAW_SPHERE_SIZE, 255, 100, 100})

                ElseIf (REC_PEDALS(PLAYER_CURRENT).Gas > 0) Then

                    Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {REC_POS(PLAYER_CURRENT).X, REC_POS(PLAYER_CURRENT).Y, REC_POS(PLAYER_CURRENT).Z,
                                                                                         DRAW_SPHERE_SIZE, 0, 200, 0})

                Else
                    Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {REC_POS(PLAYER_CURRENT).X, REC_POS(PLAYER_CURRENT).Y, REC_POS(PLAYER_CURRENT).Z,
                                                                                        DRAW_SPHERE_SIZE, 100, 100, 200})

                End If
                Dim playerScreenPos = GetScreenPositionFromWorldCoordinate(REC_POS(PLAYER_CURRENT))
                If (Game.CurrentCamera.isSphereVisible(REC_POS(PLAYER_CURRENT), DRAW_SPHERE_SIZE) And playerScreenPos.X > 360 And playerScreenPos.X < (Game.Resolution.Width - 360)) Then
                    PLAYER_TEXT.PositionX = playerScreenPos.X
                    PLAYER_TEXT.PositionY = playerScreenPos.Y
                    PLAYER_TEXT.WrapText = False
                End If
            End If
            ' Temporary checkpoints are rebuilt every frame, so old ones are deleted first.
            Dim p As MissionCheckpoint
            For Each p In TEMP_POINTS
                p.Delete()
            Next
            TEMP_POINTS.Clear()
            If (REC_CURRENT(ID) < REC_POS.Count) Then

                ' Example: current 40, DRAW_COUNT 5 and SELECTED_SLOTS 2 draw points 40 to 36,
                ' with 40 and 39 four times larger. Near the start only as many points as the
                ' index are drawn, and always at least one.
                Dim POINTS = DRAW_COUNT
                If (REC_CURRENT(ID) < DRAW_COUNT) Then
                    POINTS = REC_CURRENT(ID)

                End If
                If (POINTS = 0) Then
                    POINTS = 1
                End If
                Dim i As Integer
                Dim dis = DRAW_SPHERE_SIZE
                For i = REC_CURRENT(ID) To REC_CURRENT(ID) - POINTS + 1 Step -1

                    If (t > 0 And i <= REC_CURRENT(ID)) Then
                        dis = DRAW_SPHERE_SIZE * 4
                    Else
                        dis = DRAW_SPHERE_SIZE
                    End If
                    If (i <= REC_CURRENT(ID)) Then
                        t -= 1
                    End If

                    If (REC_PEDALS(i).Break <> 0) Then

                        Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {REC_POS(i).X, REC_POS(i).Y, REC_POS(i).Z, dis, 255, 0, 0})

                    ElseIf (REC_PEDALS(i).Gas > 0) Then

                        Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {REC_POS(i).X, REC_POS(i).Y, REC_POS(i).Z, dis, 0, 200, 0})

                    Else
                        Native.Function.Call("DRAW_CHECKPOINT", New Parameter() {REC_POS(i).X, REC_POS(i).Y, REC_POS(i).Z, dis, 100, 100, 200})

                    End If
                Next
            End If
        Else
            If (TEMP_POINTS.Count > 0) Then
                For Each p As MissionCheckpoint In TEMP_POINTS
                    p.Delete()
                Next
                TEMP_POINTS.Clear()
            End If
        End If

    End Sub

    Public Sub alignHeadingWithBot(ByVal ID As Integer)

        Dim Driver As GTA.Vehicle = getVehicle(ID)

        If (REC_HEAD.Count > REC_CURRENT(ID) And Game.Exists(Driver)) Then
            debugThis(REC_HEAD(REC_CURRENT(ID)) & " " & Driver.Heading, "")
            REC_HEAD(REC_CURRENT(ID)) = Driver.Heading

        End If
    End Sub

    Public Sub RealignHeading()




        If (REC_HEAD.Count > 0) Then



        End If


    End Sub

    ''' <summary>
    ''' This always works on InterCom.BOTS(0) and its first driver, whichever instance it is called
    ''' on. The index wraps to 0 at the end.
    ''' </summary>
    Public Sub calcCurrentPoint()
        If (InterCom.BOTS(0).REC_POS.Count = 0) Then
            Return
        End If

        If (GTA.Game.LocalPlayer.Character.Position.DistanceTo(InterCom.BOTS(0).REC_POS(InterCom.BOTS(0).REC_CURRENT(0))) < InterCom.BOTS(0).REC_DENSITY) Then
            If (InterCom.BOTS(0).REC_CURRENT(0) + 1 < InterCom.BOTS(0).REC_POS.Count) Then
                InterCom.BOTS(0).REC_CURRENT(0) += 1
            Else
                InterCom.BOTS(0).REC_CURRENT(0) = 0
            End If
        End If
    End Sub

    Public Sub playPath(Optional ByVal ID As Integer = 0)
        If (TICK_TIME >= getTimerA()) Then

        End If
        ' smartDrive runs before the driver count check below.
        smartDrive(ID)
        If (DRIVERS.Count <= ID) Then
            Return
        End If

        Dim targetOffset As Vector3 = DRIVERS(ID).GetOffset(TARGETPOS(ID))
        ' Only the first driver's call also advances the player's index.
        If (ID = 0) Then
            drivePath(ID)
        End If

        If (REC_POS.Count > 0 And Not FROZEN) Then
            ' A driver moves to its next point once the target lies within 15 units ahead or
            ' behind, 30 units sideways, and 80 units in distance.
            If (targetOffset.Y < 15 And targetOffset.Y > -15 And (targetOffset.X < 30 And targetOffset.X > -30) And DRIVERS(ID).Position.DistanceTo(TARGETPOS(ID)) < 80) Then
                If (REC_CURRENT(ID) + 1 < REC_POS.Count) Then
                    REC_CURRENT(ID) += 1
                ElseIf (REC_POS.Count > 4 AndAlso REC_POS(4).DistanceTo(REC_POS(REC_CURRENT(ID))) < 100) Then
                    ' At the end of the recording a lap counts only if point 4 is within 100 units
                    ' of the last point. The driver then restarts at point 4.
                    REC_CURRENT(ID) = 4
                    TARGETPOS(ID) = REC_POS(4)
                    RESULTS.Laps(ID) += 1
                End If
            End If

            RESULTS.Pos = REC_CURRENT(ID)
            ' stats(0) holds the highest point index reached by anyone, bots here and the player
            ' in drivePath. The leader is decided by that index alone, not by laps.
            If (REC_CURRENT(ID) > RESULTS.stats(0)) Then
                RESULTS.stats(0) = REC_CURRENT(ID)
                RESULTS.Winning = CType(ID, DriverID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Once a second per driver: when the target has not moved relative to the car since the last
    ''' check, the driver is taken as stuck and autoDrive moves it on.
    ''' </summary>
    Private Sub smartDrive(ByVal ID As Integer)
        If (DRIVERS.Count <= ID OrElse FROZEN OrElse SMART_TIME(ID) > getTimerA()) Then
            Return
        End If
        SMART_TIME(ID) = getTimerA() + 1000
        Dim offset As Vector3 = DRIVERS(ID).GetOffset(TARGETPOS(ID))
        If (offset.DistanceTo(SMART_LAST_OFFSET(ID)) < 0.5F) Then
            autoDrive(ID)
        End If
        SMART_LAST_OFFSET(ID) = offset
    End Sub

    Public Sub drivePath(ByVal id As Integer)
        If (Not GTA.Game.LocalPlayer.Character.isSittingInVehicle()) Then
            Return
        End If

        GTA.Game.LocalPlayer.Character.WillFlyThroughWindscreen = False

        If (REC_POS.Count > 0) Then
            Dim playerOffset As Vector3 = GTA.Game.LocalPlayer.Character.CurrentVehicle.GetOffset(REC_POS(PLAYER_CURRENT))
            ' A point more than 30 units sideways or 50 along means the player is off the line,
            ' and the index is left alone rather than walked.
            If (Math.Abs(playerOffset.X) > 30 Or Math.Abs(playerOffset.Y) > 50) Then
                Return
            End If

            ' PLAYER_CURRENT advances when its point is at most 12 units ahead and steps back when
            ' more than 18 ahead. Between 12 and 18 it holds, which keeps the index from flipping
            ' every frame.
            If (playerOffset.Y <= 12) Then
                If (PLAYER_CURRENT + 1 < REC_POS.Count) Then
                    PLAYER_CURRENT += 1
                ElseIf (REC_POS.Count > 6) Then
                    ' The player's lap wraps to point 6, and needs more than 6 points. Bots wrap
                    ' to point 4 in playPath.
                    PLAYER_CURRENT = 6
                    RESULTS.Laps(0) += 1
                End If
                If (PLAYER_CURRENT > REC_CURRENT(id) + 10000) Then

                End If
            ElseIf (playerOffset.Y > 18) Then
                If (PLAYER_CURRENT - 1 >= 0) Then
                    PLAYER_CURRENT -= 1
                Else
                    ' Stepping back from point 0 wraps to the last point.
                    PLAYER_CURRENT = REC_POS.Count - 1
                End If
                If (PLAYER_CURRENT > REC_CURRENT(id) + 10000) Then

                End If
            End If

            If (PLAYER_CURRENT > RESULTS.stats(0)) Then
                RESULTS.stats(0) = PLAYER_CURRENT
                RESULTS.Winning = DriverID.Player
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears every per-point list but leaves drivers and indices as they are. The methods that
    ''' return when REC_POS.Count &lt;= REC_CURRENT(ID) then do nothing.
    ''' </summary>
    Public Sub clearPoints()
        REC_POS.Clear()
        REC_HEAD.Clear()
        REC_PEDALS.Clear()
        REC_SPEED.Clear()
        REC_GAS.Clear()
        REC_RXYZ.Clear()
        REC_TXYZ.Clear()
        REC_VELOCITY.Clear()
        REC_STEER.Clear()
    End Sub

    ''' <summary>
    ''' Each line needs at least 7 space-separated numbers: x y z heading speed brake gas. Shorter
    ''' or non-numeric lines are skipped without notice.
    ''' </summary>
    Public Sub importRecord(Optional ByVal filePath As String = "\scripts\rec\1.txt")
        REC_POS.Clear()
        REC_HEAD.Clear()
        REC_PEDALS.Clear()
        REC_SPEED.Clear()
        REC_GAS.Clear()
        REC_STEER.Clear()
        REC_TIME.Clear()

        RESULTS.Laps = {0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0}
        RESULTS_P.Laps = {0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0, _
        0, 0, 0, 0, 0}
        RESULTS.Pos = 0
        FROZEN = False

        ' The reset happens before the file check, so a missing file still leaves an empty
        ' recording and zeroed laps.
        Dim i As Integer
        For i = 0 To DRIVERS_COUNT - 1
            REC_CURRENT(i) = 0
        Next

        Dim imported As Integer = 0
        If (Not File.Exists(GTA.Game.InstallFolder & filePath)) Then
            Return
        End If

        Dim lines() As String = File.ReadAllLines(GTA.Game.InstallFolder & filePath)
        If (lines.Length > 0) Then
            For Each line As String In lines
                Dim values() As String = line.Split(" "c)
                If (values.Length > 6 AndAlso (IsNumeric(values(0)) And IsNumeric(values(1)) And IsNumeric(values(2)))) Then
                    Dim point As New Vector3(Single.Parse(values(0)), Single.Parse(values(1)), Single.Parse(values(2)))
                    If (IsNumeric(values(3)) And IsNumeric(values(4)) And IsNumeric(values(5)) And IsNumeric(values(6))) Then
                        ' A point closer than REC_DENSITY to the last kept one is dropped.
                        ' Example: with density 3, points at 0, 1, 2 and 3.5 along a line keep
                        ' only 0 and 3.5. The first valid line is always kept.
                        If (imported > 0) Then
                            If (point.DistanceTo(LAST_IMPORT_POS) >= REC_DENSITY) Then
                                REC_POS.Add(point)
                                REC_HEAD.Add(Single.Parse(values(3)))
                                REC_SPEED.Add(Single.Parse(values(4)))
                                ' exportRecord writes Break as field 5 and Gas as field 6. The
                                ' constructor receives them as field 6 then field 5, so the order
                                ' must match the PEDALS constructor.
                                REC_PEDALS.Add(New PEDALS(Single.Parse(values(6)), Single.Parse(values(5)), 0))
                                LAST_IMPORT_POS = point
                                imported += 1
                            End If
                        Else
                            LAST_IMPORT_POS = point
                            REC_POS.Add(point)
                            REC_HEAD.Add(Single.Parse(values(3)))
                            REC_SPEED.Add(Single.Parse(values(4)))
                            REC_PEDALS.Add(New PEDALS(Single.Parse(values(6)), Single.Parse(values(5)), 0))
                            imported += 1
                        End If
                    End If
                End If
            Next

            ' The start offset is applied only when it is above 0 and inside the recording, since
            ' setCurrentPoint also rejects 0.
            If (LAP_START_OFFSET > 0 And REC_POS.Count > LAP_START_OFFSET) Then
                setCurrentPoint(LAP_START_OFFSET)
                GTA.Game.Console.Print("CURRENT POINT : " & LAP_START_OFFSET)
            End If

            debugThis("SUCCESSFULLY IMPORTED " & PATH_FILE(RRR_SLOT) & " | " & REC_POS.Count & " points", "")
        End If
    End Sub

    Public Sub exportRecord(Optional ByVal filePath As String = "\scripts\rec\1.txt")
        Dim LOG_EXPORT = ""
        ' IS_EXPORTING blocks a second export while one is running. The text is built fully in
        ' memory before the file is replaced.
        If (IS_EXPORTING) Then
            Return
        End If

        If (REC_POS.Count > 0) Then
            IS_EXPORTING = True
            Try
                Dim i As Integer = 0
                While (i < REC_POS.Count)
                    LOG_EXPORT += REC_POS.Item(i).X & " " & REC_POS.Item(i).Y & " " & REC_POS.Item(i).Z & " " & REC_HEAD.Item(i) & " " & REC_SPEED.Item(i) & " " & REC_PEDALS.Item(i).Break & " " & REC_PEDALS.Item(i).Gas & vbNewLine
                    i += 1
                End While

                File.Delete(GTA.Game.InstallFolder & "\scripts\" & filePath)
                File.WriteAllText(GTA.Game.InstallFolder & "\scripts\" & filePath, LOG_EXPORT)

                GTA.Game.Console.Print("SUCCESSFULLY EXPORTED " & CarrecInOut.record.Count)


                Dim x = 0
                Dim rec As CarrecInOut.CarRec
                ' The replay list is built only when it is empty, so a later export writes the list
                ' built first. Only points with a recorded time go in: an imported text has none.
                If (CarrecInOut.record.Count = 0) Then

                    While (x < REC_TIME.Count)
                        Dim converter As ExtraMenu.HashContainer
                        converter.Int32 = REC_TIME(x)
                        rec.Time = converter.UInt32
                        GTA.Game.Console.Print("AT : " & x)
                        GTA.Game.Console.Print(UShort.TryParse(Math.Floor(REC_VELOCITY.Item(x).X * 16383.5), 0))
                        GTA.Game.Console.Print(UShort.TryParse(Math.Floor(REC_VELOCITY.Item(x).Y * 16383.5), 0))
                        GTA.Game.Console.Print(UShort.TryParse(Math.Floor(REC_VELOCITY.Item(x).Z * 16383.5), 0))

                        ' Velocity components are 0 or 3.99, set in recordPath. 3.99 × 16383.5 is
                        ' about 65370, below 65535, while 4 would give 65534.
                        rec.velocityX = REC_VELOCITY.Item(x).X * 16383.5
                        rec.velocityY = REC_VELOCITY.Item(x).Y * 16383.5
                        rec.velocityZ = REC_VELOCITY.Item(x).Z * 16383.5
                        GTA.Game.Console.Print("VEL GOOD 2")
                        GTA.Game.Console.Print(Math.Floor(REC_RXYZ.Item(x).X * 127.0F))
                        GTA.Game.Console.Print(REC_RXYZ.Item(x).Y * 127.0F)
                        GTA.Game.Console.Print(REC_RXYZ.Item(x).Z * 127.0F)
                        ' Orientation components are scaled by 127 and floored: 1 gives 127, 0.5 gives
                        ' 63, and -1 gives -127.
                        rec.XYZRightX = Math.Floor(REC_RXYZ.Item(x).X * 127.0F)
                        rec.XYZRightY = Math.Floor(REC_RXYZ.Item(x).Y * 127.0F)
                        rec.XYZRightZ = Math.Floor(REC_RXYZ.Item(x).Z * 127.0F)
                        GTA.Game.Console.Print("R GOOD")
                        rec.XYZTopX = Math.Floor(REC_TXYZ.Item(x).X * 127.0F)
                        rec.XYZTopY = Math.Floor(REC_TXYZ.Item(x).Y * 127.0F)
                        rec.XYZTopZ = Math.Floor(REC_TXYZ.Item(x).Z * 127.0F)
                        GTA.Game.Console.Print("T GOOD")
                        ' Example: steering 0.5 becomes 0.5 / 10 × 127 = 6.35.
                        rec.SteeringAngle = (REC_STEER.Item(x) / 10 * 127.0F)
                        GTA.Game.Console.Print("STEER GOOD")

                        ' Pedals are scaled by 100 and capped at 254: 1.0 gives 100, and 3.0 gives
                        ' 254.
                        Dim NewGas = CInt(REC_PEDALS.Item(x).Gas * 100.0)

                        If (NewGas > 254) Then
                            NewGas = 254

                        End If
                        Dim NewBreak = CInt(REC_PEDALS.Item(x).Break * 100.0)
                        If (NewBreak > 254) Then
                            NewBreak = 254

                        End If
                        rec.GasPedalPower = NewGas
                        rec.BreakPedalPower = NewBreak
                        rec.Handbrake = REC_PEDALS.Item(x).HandBreak


                        rec.PositionX = REC_POS.Item(x).X
                        rec.PositionY = REC_POS.Item(x).Y
                        rec.PositionZ = REC_POS.Item(x).Z
                        CarrecInOut.record.Add(rec)
                        x += 1
                    End While

                End If
                CarrecInOut.writeRRR("")
            Finally
                IS_EXPORTING = False
            End Try
        End If

    End Sub
    Public Sub recordPath()
        If (GTA.Game.LocalPlayer.Character.isSittingInVehicle()) Then

            If (REC) Then
                Dim gas_pedal As Single
                Dim newGas As Boolean
                Dim current_gas As Single
                Dim Driver As GTA.base.iAddressableObject = GTA.Game.LocalPlayer.Character.CurrentVehicle

                ' A point is also forced whenever this value changes to a new positive value, even
                ' closer than REC_DENSITY.
                gas_pedal = MemBiter.Functions.GetFloat(4296, Driver.MemoryAddress)

                newGas = False
                If (gas_pedal > 0 AndAlso LAST_GAS_PEDAL <> gas_pedal) Then

                    LAST_GAS_PEDAL = gas_pedal
                    newGas = True
                    debugThis("You are now recording...", "")
                End If


                ' REC_CURRENT(0) follows the newest point, so the trail is drawn around it while
                ' recording.
                If (REC_POS.Count > 0) Then

                    REC_CURRENT(0) = REC_POS.Count - 1
                End If

                If (TARGET_PREV_POS.DistanceTo(GTA.Game.LocalPlayer.Character.CurrentVehicle.Position) >= REC_DENSITY Or newGas) Then


                    Dim current_hand_break As Single
                    Dim current_break As Single
                    Dim velocity As Vector3
                    Dim hand_break As Byte
                    Driver = GTA.Game.LocalPlayer.Character.CurrentVehicle
                    Dim addr As Integer = (MemBiter.Functions.GetInt(32, Driver.MemoryAddress))
                    Dim e As RealVector = getRealVector(addr, 0)
                    REC_RXYZ.Add(New Vector3(e.RightVector.X, e.RightVector.Y, e.RightVector.Z))
                    REC_TXYZ.Add(New Vector3(e.TopVector.X, e.TopVector.Y, e.TopVector.Z))
                    REC_POS.Add(GTA.Game.LocalPlayer.Character.CurrentVehicle.Position)
                    TARGET_PREV_POS = GTA.Game.LocalPlayer.Character.CurrentVehicle.Position


                    ' Speed is stored in km/h: 25 per second is stored as 90.
                    REC_SPEED.Add(GTA.Game.LocalPlayer.Character.CurrentVehicle.Speed * 3.6)
                    REC_HEAD.Add(GTA.Game.LocalPlayer.Character.CurrentVehicle.Heading)

                    velocity = GTA.Game.LocalPlayer.Character.CurrentVehicle.Velocity

                    ' Each velocity axis is reduced to 0, or to 3.99 when its magnitude is above
                    ' 1.
                    If (Math.Abs(velocity.X) > 1.0F) Then
                        velocity.X = 3.99F
                    Else
                        velocity.X = 0.0F
                    End If

                    If (Math.Abs(velocity.Z) > 1.0F) Then
                        velocity.Z = 3.99F
                    Else
                        velocity.Z = 0.0F
                    End If

                    If (Math.Abs(velocity.Y) > 1.0F) Then
                        velocity.Y = 3.99F
                    Else
                        velocity.Y = 0.0F
                    End If

                    REC_VELOCITY.Add(velocity)


                    ' Times are measured from REC_START_TIME, not from the first point.
                    REC_TIME.Add(getTimerA - REC_START_TIME)

                    REC_STEER.Add(MemBiter.Functions.GetFloat(4312, Driver.MemoryAddress))


                    current_gas = MemBiter.Functions.GetFloat(4324, Driver.MemoryAddress)
                    ' Negative readings are stored as 0.
                    If (current_gas <= 0) Then
                        current_gas = 0
                    End If
                    current_break = MemBiter.Functions.GetFloat(4300, Driver.MemoryAddress)
                    current_hand_break = MemBiter.Functions.GetByte(3940, Driver.MemoryAddress)
                    hand_break = 0
                    ' hand_break is 1 only when the byte read is above 100.
                    If (current_hand_break > 100) Then
                        hand_break = 1
                    End If
                    If (Game.isKeyPressed(Keys.S)) Then

                        REC_PEDALS.Add(New PEDALS(current_gas, current_break, hand_break))
                    Else

                        REC_PEDALS.Add(New PEDALS(current_gas, current_break, hand_break))

                    End If

                End If

            End If

        End If
    End Sub

End Class
