''' <summary>
''' Reads and writes fields of per-model records through MemBiter.Functions. Each record is picked
''' by a model index and a byte offset from ModelOffsets, and every accessor passes the same fixed
''' constant along with them. getModelName and getModelInfoFloat chain the lookups: a vehicle's
''' ModelID byte selects the model record, its HandlingIndex field is passed to getAddressOfArray,
''' and bytes are read from the address that call returns.
''' </summary>
Public Class CModelInfo

    ''' <summary>
    ''' The enum value is passed straight through as the offset argument, so changing a number
    ''' changes which memory is read or written.
    ''' </summary>
    Enum ModelOffsets
        MassData = 4
        CollisionData = 8
        CameraZ = 56
        Hash = 60
        ShadowOrWheel = 116
        HandlingIndex = 140
    End Enum

    Enum MassData
        ModelMass = 28
    End Enum

    Public Shared Function readModelInfoInt(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets) As Integer
        Return MemBiter.Functions.getModelInfoInt(modelID, &H15F73B0, mOffsets)
    End Function

    Public Shared Function readModelInfoFloat(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets) As Single
        Return MemBiter.Functions.getModelInfoFloat(modelID, &H15F73B0, mOffsets)
    End Function

    'Write to modelInfoArray
    Public Shared Sub writeModelInfoByte(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets, ByVal value As Integer)
        MemBiter.Functions.setModelInfoByte(modelID, &H15F73B0, mOffsets, value)
    End Sub
    Public Shared Sub writeModelInfoInt(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets, ByVal value As Integer)
        MemBiter.Functions.setModelInfoInt(modelID, &H15F73B0, mOffsets, value)
    End Sub
    Public Shared Sub writeModelInfoFloat(ByVal modelID As Integer, ByVal mOffsets As ModelOffsets, ByVal value As Single)
        MemBiter.Functions.setModelInfoFloat(modelID, &H15F73B0, mOffsets, value)
    End Sub

    ''' <summary>
    ''' Returns "" when the vehicle no longer exists. Otherwise the result comes from the second
    ''' 16-byte read, from arr(IntValue); the first read, from the handling entry, only feeds the
    ''' debug lines.
    ''' </summary>
    Public Shared Function getModelName(ByVal veh As GTA.Vehicle)

        ' New Char(16) has 17 slots, indices 0 to 16. Both loops fill 0 to 15, so the last slot
        ' keeps its default value.
        Dim CVehicleName As Char() = New Char(16) {}

        If GTA.Game.Exists(veh) = False Then
            Return ""
        End If

        ' The ModelID byte of the vehicle's memory is used as the model index for the model
        ' info lookup.
        Dim vehModel As Integer = MemBiter.Functions.GetByte(CEntity.EntityOffset.ModelID, veh.MemoryAddress)
        Dim handlingIndex As Integer = readModelInfoInt(vehModel, ModelOffsets.HandlingIndex)
        Dim address As Integer = MemBiter.Functions.getAddressOfArray(handlingIndex)

        Dim currentEnum As CHandlingData.CVehicleInfo = CType(SearchOffset, CHandlingData.CVehicleInfo)

        debugThis("BYTE: " & currentEnum.ToString() & " = " & MemBiter.Functions.GetByte(SearchOffset, address), "")
        For i = 0 To 15
            CVehicleName(i) = Convert.ToChar(MemBiter.Functions.GetByte(i, address))
        Next


        ' Offset 0 logs the copied name bytes, offsets 16 and up log the float at that offset, and
        ' offsets 1 to 15 log nothing more.
        If SearchOffset = 0 Then
            debugThis("ADRESA: " & currentEnum.ToString() & " = " & Convert.ToString(CVehicleName), "")
        Else
            If SearchOffset >= 16 Then
                debugThis("ADRESA: " & currentEnum.ToString() & " = " & MemBiter.Functions.GetFloat(SearchOffset, address), "")
            End If

        End If

        ' arr(128) declares 129 entries, indices 0 to 128, each filled with getAddressOfArray for
        ' that index.
        Dim arr(128) As Integer, i2 As Int32

        For i2 = 0 To UBound(arr)

            arr(i2) = MemBiter.Functions.getAddressOfArray(i2)

        Next

        For i = 0 To 15
            CVehicleName(i) = Convert.ToChar(MemBiter.Functions.GetByte(i, arr(IntValue)))
        Next
        Return Convert.ToString(CVehicleName)

    End Function

    ''' <summary>
    ''' Prints the handling index of the local player's current vehicle to the game console and
    ''' returns Nothing, which is 0 as a Single.
    ''' </summary>
    Public Shared Function getModelInfoFloat(ByVal mdoelId As Integer) As Single

        Dim playerVehicle As GTA.Vehicle = GTA.Game.LocalPlayer.Character.CurrentVehicle


        Dim vehModel As Integer = MemBiter.Functions.GetByte(CEntity.EntityOffset.ModelID, playerVehicle.MemoryAddress)
        Dim handlingIndex As Integer = readModelInfoInt(vehModel, ModelOffsets.HandlingIndex)

        GTA.Game.Console.Print(handlingIndex)

        Return Nothing

    End Function

End Class
