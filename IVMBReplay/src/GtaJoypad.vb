Imports GTA

''' <summary>
''' Wrappers over the game's pad natives.
''' </summary>
Module GtaJoypad


    Public Event GamePadButtonEvent(ByVal ID As Integer)

    ''' <summary>
    ''' The values are the ids passed to IS_BUTTON_PRESSED and do not follow declaration order, so
    ''' members must not be renumbered.
    ''' </summary>
    Public Enum GTAButtons

        BUTTON_BACK = 13 'Back 
        BUTTON_START = 12 'Start 
        BUTTON_X = 14 'X 
        BUTTON_Y = 15 'Y 
        BUTTON_A = 16 'A 
        BUTTON_B = 17 'B 
        BUTTON_DPAD_UP = 8 'D Pad Up 
        BUTTON_DPAD_DOWN = 9 'D Pad Down 
        BUTTON_DPAD_LEFT = 10 ' D Pad Left 
        BUTTON_DPAD_RIGHT = 11 ' D Pad Right 
        BUTTON_TRIGGER_LEFT = 5 'Left Trigger 
        BUTTON_TRIGGER_RIGHT = 7 'Right Trigger 
        BUTTON_BUMPER_LEFT = 4 'Left Bumper 
        BUTTON_BUMPER_RIGHT = 6 'Right Bumper 
        BUTTON_STICK_LEFT = 18 'Left Stick Button
        BUTTON_STICK_RIGHT = 19 'Right Stick Button

    End Enum

    ''' <summary>
    ''' Returns the native's pressed state for the given button on pad GamePadID.
    ''' </summary>
    Public Function getIsButtonPressed(ByVal GamePadID As Integer, ByVal btn As GTAButtons) As Boolean

        Dim ptr1 As New Native.Pointer(GetType(Single))
        Dim ptr2 As New Native.Pointer(GetType(Single))
        Dim ptr3 As New Native.Pointer(GetType(Single))
        Dim ptr4 As New Native.Pointer(GetType(Single))
        If Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", GamePadID, CInt(btn)) = True Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' The four outputs are read back through Native.Parameter.Value and parsed as Single; a value
    ''' that fails to parse throws.
    ''' </summary>
    Public Function getGamePadStickPos(ByVal id As Integer) As Vector4 'x is left, y is down, z is right, w is up
        Dim ptr1 As New Native.Pointer(GetType(Int32))
        Dim ptr2 As New Native.Pointer(GetType(Int32))
        Dim ptr3 As New Native.Pointer(GetType(Int32))
        Dim ptr4 As New Native.Pointer(GetType(Int32))

        Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", id, ptr1, ptr2, ptr3, ptr4)


        Dim pos As New Vector4(Single.Parse(CType(ptr1, Native.Parameter).Value), Single.Parse(CType(ptr2, Native.Parameter).Value), Single.Parse(CType(ptr3, Native.Parameter).Value), Single.Parse(CType(ptr4, Native.Parameter).Value))
        Return pos
    End Function

    Public Function getGamePadPitchRoll(ByVal id As Integer) As Vector2 'x is pitch
        Dim ptr1 As New Native.Pointer(GetType(Single))
        Dim ptr2 As New Native.Pointer(GetType(Single))
        Dim ptr3 As New Native.Pointer(GetType(Single))
        Dim ptr4 As New Native.Pointer(GetType(Single))

        ' Only the first two outputs are filled by this native and returned.
        Native.Function.Call("GET_PAD_PITCH_ROLL", id, ptr1, ptr2)


        Dim pos As New Vector2(Single.Parse(CType(ptr1, Native.Parameter).Value), Single.Parse(CType(ptr2, Native.Parameter).Value))
        Return pos
    End Function
End Module
