' Wraps one game checkpoint as a native handle, where a Handle of 0 means none exists. Type 1 is
' drawn with DRAW_CHECKPOINT_WITH_ALPHA from position, radius and colour, while types 2 to 9 use
' CREATE_CHECKPOINT with an arrow target and no colour. The constructor stores every setting and
' creates the handle at once. After that, the Position, DrawColor, Size, ArrowDirection and Type
' setters delete the old handle and create a new one, so each change shows in game. Enabled and
' Delete release the handle and stop GTimer.
Imports System.Drawing

Public Class MissionCheckpoint

    Public Name As String = ""
    Private Initialized As Boolean = False
    ''' <summary>
    ''' The code tests this with "If Handle", which treats any non-zero value as True, and clears it
    ''' by assigning Nothing, which stores 0.
    ''' </summary>
    Private Handle As Integer = Nothing
    Private WithEvents GTimer As New GTA.Timer(1)
    Public Event PlayerInArea()
    Private CheckColor As Color = Color.Chocolate
    Private PlayInArea As Boolean = False
    Private DrawPosition As GTA.Vector3
    Private TargetPosition As GTA.Vector3
    ''' <summary>
    ''' 1 selects DRAW_CHECKPOINT_WITH_ALPHA; 2 to 9 select CREATE_CHECKPOINT and are passed to it
    ''' as its first argument.
    ''' </summary>
    Private DrawType As Integer = 2
    Public Property DeleteOnCollision As Boolean = False
    Public Property Enabled() As Boolean
        Get
            Return Initialized
        End Get
        Set(ByVal bEnable As Boolean)
            ' Enabling a type 1 checkpoint always draws again, while other types create a handle
            ' only when none exists, so enabling twice does not create a second checkpoint.
            If bEnable = True Then
                Initialized = True
                If DrawType = 1 Then
                    Handle = GTA.Native.Function.Call(Of Integer)("DRAW_CHECKPOINT_WITH_ALPHA", Position.X, Position.Y, Position.Z, Radius, CheckColor.R, CheckColor.G, CheckColor.B, CheckColor.A)
                Else
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("CREATE_CHECKPOINT", DrawType, Position.X, Position.Y, Position.Z, TargetPosition.X, TargetPosition.Y, TargetPosition.Z, Radius)
                    End If
                End If
                GTimer.Start()
            End If
            ' Disabling deletes the handle but keeps every setting, so a later enable rebuilds the
            ' same checkpoint.
            If bEnable = False Then
                Initialized = False
                GTimer.Stop()
                If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
                Handle = Nothing
            End If
        End Set
    End Property

    Public Property Position() As GTA.Vector3
        Get
            Return DrawPosition
        End Get
        Set(ByVal Value As GTA.Vector3)
            ' Applies only while Initialized; otherwise the new value is dropped. The calls use
            ' Value rather than Position because DrawPosition is assigned only after the handle is
            ' rebuilt.
            If Initialized Then
                If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
                Handle = Nothing
                If DrawType = 1 Then
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("DRAW_CHECKPOINT_WITH_ALPHA", Value.X, Value.Y, Value.Z, Radius, CheckColor.R, CheckColor.G, CheckColor.B, CheckColor.A)
                    End If
                Else
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("CREATE_CHECKPOINT", DrawType, Value.X, Value.Y, Value.Z, TargetPosition.X, TargetPosition.Y, TargetPosition.Z, Radius)
                    End If
                End If
                DrawPosition = Value
            End If
        End Set
    End Property
    Public Property DrawColor() As Color
        Get
            Return CheckColor
        End Get
        Set(ByVal Value As Color)
            ' The handle is rebuilt only for type 1, the only call that takes a colour. CheckColor
            ' is stored in every case, so the next type 1 draw picks it up.
            If Initialized And DrawType = 1 Then
                If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
                Handle = Nothing
                If DrawType = 1 Then
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("DRAW_CHECKPOINT_WITH_ALPHA", Position.X, Position.Y, Position.Z, Radius, Value.R, Value.G, Value.B, Value.A)
                    End If
                Else
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("CREATE_CHECKPOINT", DrawType, Position.X, Position.Y, Position.Z, TargetPosition.X, TargetPosition.Y, TargetPosition.Z, Radius)
                    End If
                End If
                CheckColor = Value
            End If
            CheckColor = Value
        End Set
    End Property
    Public Property TriggerArea As Single = 1.0F
    Private Radius As Single = 1.0F
    Public Property Size() As Single
        Get
            Return Radius
        End Get
        Set(ByVal Value As Single)
            ' Radius is assigned before the rebuild so the new call uses it; while not Initialized
            ' the size stays as it was.
            If Initialized Then
                If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
                Radius = Value
                Handle = Nothing
                If DrawType = 1 Then
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("DRAW_CHECKPOINT_WITH_ALPHA", Position.X, Position.Y, Position.Z, Radius, CheckColor.R, CheckColor.G, CheckColor.B, CheckColor.A)
                    End If
                Else
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("CREATE_CHECKPOINT", DrawType, Position.X, Position.Y, Position.Z, TargetPosition.X, TargetPosition.Y, TargetPosition.Z, Radius)
                    End If
                End If
            End If
        End Set
    End Property
    Public ReadOnly Property PlayerEnteredArea As Boolean
        Get
            Return PlayInArea
        End Get
    End Property
    Public Property ArrowDirection() As GTA.Vector3
        Get
            Return TargetPosition
        End Get
        Set(ByVal Value As GTA.Vector3)
            ' Stored even while disabled, so the next CREATE_CHECKPOINT call points at it.
            TargetPosition = Value
            If Initialized Then
                If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
                Handle = Nothing
                If DrawType = 1 Then
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("DRAW_CHECKPOINT_WITH_ALPHA", Position.X, Position.Y, Position.Z, Radius, CheckColor.R, CheckColor.G, CheckColor.B, CheckColor.A)
                    End If
                Else
                    If Handle = 0 Then
                        Handle = GTA.Native.Function.Call(Of Integer)("CREATE_CHECKPOINT", DrawType, Position.X, Position.Y, Position.Z, TargetPosition.X, TargetPosition.Y, TargetPosition.Z, Radius)
                    End If
                End If
            End If
        End Set
    End Property
    Public Property TimeSinceLastVisit As Single = 0.0F
    Public Property EnableAudio As Boolean = True
    Private Shared SoundID As Integer = -1
    Public Property Type() As Integer
        Get
            Return DrawType
        End Get
        Set(ByVal CheckpointType As Integer)
            ' Values 2 to 9 are stored and rebuild the handle even while disabled, and 1 deletes
            ' the handle and draws with alpha. Any other value changes nothing: for example, Type
            ' = 10 keeps the old DrawType and handle.
            If CheckpointType >= 2 And CheckpointType <= 9 Then
                DrawType = CheckpointType
                If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
                Handle = Nothing
                Handle = GTA.Native.Function.Call(Of Integer)("CREATE_CHECKPOINT", DrawType, Position.X, Position.Y, Position.Z, TargetPosition.X, TargetPosition.Y, TargetPosition.Z, Radius)
            ElseIf CheckpointType = 1 Then
                If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
                Handle = Nothing
                If Handle = 0 Then
                    Handle = GTA.Native.Function.Call(Of Integer)("DRAW_CHECKPOINT_WITH_ALPHA", Position.X, Position.Y, Position.Z, Radius, CheckColor.R, CheckColor.G, CheckColor.B, CheckColor.A)
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the fields instead of its position, size and colour arguments. Type 1 passes 0.3 as
    ''' the alpha, and a type outside 1 to 9 creates nothing, leaving Handle at 0.
    ''' </summary>
    Private Sub CreateCheck(ByVal CheckPointPosition As GTA.Vector3, ByVal PointTo As GTA.Vector3, ByVal Size As Single, ByVal Color As Color, Optional ByVal Type As Integer = 2)
        If Type = 1 Then
            Handle = GTA.Native.Function.Call(Of Integer)("DRAW_CHECKPOINT_WITH_ALPHA", Position.X, Position.Y, Position.Z, Radius, CheckColor.R, CheckColor.G, CheckColor.B, 0.3F)
        ElseIf Type > 1 And Type <= 9 Then
            Handle = GTA.Native.Function.Call(Of Integer)("CREATE_CHECKPOINT", DrawType, DrawPosition.X, DrawPosition.Y, DrawPosition.Z, PointTo.X, PointTo.Y, PointTo.Z, Radius)
        End If
    End Sub
    Public Sub New(ByVal CheckPointPosition As GTA.Vector3, ByVal PointTo As GTA.Vector3, ByVal Size As Single, ByVal Color As Color, Optional ByVal Type As Integer = 2, Optional cName As String = "")
        TargetPosition = PointTo
        DrawType = Type

        DrawPosition = CheckPointPosition
        Radius = Size
        CheckColor = Color

        ' The fields above must be set first because CreateCheck reads DrawPosition, Radius,
        ' CheckColor and DrawType.
        CreateCheck(DrawPosition, PointTo, Size, Color, Type)
        ' GTimer is not started here; only the Enabled setter starts it.
        Initialized = True
    End Sub

    ''' <summary>
    ''' The handle is deleted whether or not the checkpoint is Initialized, but the timer is stopped
    ''' and released only when it is.
    ''' </summary>
    Public Sub Delete()
        If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
        Handle = Nothing
        If Initialized Then
            If Handle Then GTA.Native.Function.Call("DELETE_CHECKPOINT", Handle)
            Initialized = False
            GTimer.Stop()
            GTimer = Nothing
            Handle = Nothing
        End If
    End Sub

    Public Shared Sub ClearAll()

    End Sub
End Class
