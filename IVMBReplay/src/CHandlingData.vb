' Reads and writes fields of vehicle handling records in game memory through the Functions
' helpers, using CVehicleInfo values as byte offsets from a record's base address. Each
' per-vehicle accessor first checks that the vehicle exists and chooses which pointer field of the
' vehicle to follow by model kind. It then reads that 4-byte pointer from the vehicle's memory and
' reads or writes at the requested offset from it. copyHandlingTo instead works on handling
' entries addressed by ID, then repoints the current vehicle's model at the source entry. Gear
' ratios are found by stepping 4 bytes per GearRatio value from m_fGearReverse.
Imports MemBiter
Public Class CHandlingData
    ''' <summary>
    ''' Values are gear indexes rather than offsets; the gear accessors multiply them by 4 and add
    ''' m_fGearReverse to reach each ratio's float.
    ''' </summary>
    Enum GearRatio As Integer
        Reverse = 0
        First = 1
        Second = 2
        Third = 3
        Fourth = 4
        Fifth = 5
        Sixth = 6
        Seventh = 7
    End Enum
    ''' <summary>
    ''' Byte offsets from the base of a handling record, not field values; most fields sit 4 bytes
    ''' apart, and copyHandlingTo copies 4 bytes at each listed offset.
    ''' </summary>
    Enum CVehicleInfo As Integer
        fMass = &H10
        centreOfMassX = &H20
        centreOfMassY = &H24
        centreOfMassZ = &H28
        nPercentSubmerged = &H30
        m_fGearboxPowerX = &H38
        m_fDriveInertia = &H3C
        m_nDriveGears = &H40
        m_fDriveForce = &H44
        m_fGearboxQuickness = &H48
        m_fGearRatioSomething = &H4C
        m_fGearRatioSomething2 = &H50
        m_fGearReverse = &H54
        m_fGearFirst = &H58
        m_fGearSecond = &H5C
        m_fGearThird = &H60
        m_fGearFourth = &H64
        m_fGearFifth = &H68
        m_fGearSixth = &H6C
        m_fGearSeventh = &H70
        m_fBrakeForce = &H74
        m_fBrakeBias = &H78
        m_fBrakeUnk2 = &H7C
        m_fBrakeUnk3 = &H80
        m_fSteering = &H84
        m_fBrakeUnk5 = &H88
        m_fTractionCurveMax = &H8C
        m_fExtraparam = &H90
        m_fTractionCurveMin = &H94
        m_fTractionCurveUnk2 = &H98
        m_fTractionCurveUnk3 = &H9C
        m_fTractionCurveUnk4 = &HA0
        m_fTractionCurveUnk5 = &HA4
        m_fTractionCurveUnk6 = &HA8
        m_fFrictionSomething = &HAC
        m_fFrictionSomething2 = &HB0
        m_fSuspensionForce = &HB4
        m_fSuspensionCompDamp = &HB8
        m_fSuspensionReboundDamp = &HBC
        m_fSuspensionUpperLimit = &HC0
        m_fSuspensionLowerLimit = &HC4
        m_fSuspensionRaise = &HC8
        m_BouncienessF = &HCC
        m_BouncienessR = &HD0
        m_fCollisionDamageMult = &HD4
        m_fWeaponDamageMult = &HD8
        m_fDeformationDamageMult = &HDC
        m_fEngineDamageMult = &HE0
        m_fSeatOffsetDist = &HE4
        m_nMonetaryValue = &HE8
    End Enum

    Public Shared Sub copyHandlingTo(ByVal srcHandlingID As Integer, ByVal destHandlingID As Integer)
        ' Only offsets named in CVehicleInfo are copied, so unlisted bytes are left as they were;
        ' for example, after fMass at 0x10 the next entry is centreOfMassX at 0x20, so bytes 0x14
        ' to 0x1F are not copied.
        Dim allHandlingData As Array = System.Enum.GetValues(GetType(CHandlingData.CVehicleInfo))
        ' Both entry addresses are resolved once, before the loop, from the handling IDs rather
        ' than from any vehicle.
        Dim HandlingDataFromIDPtr As Integer = Functions.getAddressOfArray(srcHandlingID)
        Dim HandlingDataToIDPtr As Integer = Functions.getAddressOfArray(destHandlingID)
        ' Every CVehicleInfo field is copied as its 4 bytes from the source entry to the
        ' destination entry.
        For Each field As CVehicleInfo In allHandlingData
            ' Floats are moved as raw 4-byte integers, so their bit patterns arrive unchanged with
            ' no conversion.
            Functions.SetInt(field, HandlingDataToIDPtr, Functions.GetInt(field, HandlingDataFromIDPtr))
        Next
        ' The model that gets changed comes from the local player's current vehicle, not from
        ' either handling ID; on foot there is none.
        If Not GTA.Game.Exists(GTA.Game.LocalPlayer.Character.CurrentVehicle) Then Return
        ' The cast exposes MemoryAddress, the base that the CEntity offsets are added to.
        Dim vehicle As GTA.base.iAddressableObject = GTA.Game.LocalPlayer.Character.CurrentVehicle
        ' The index used is that single byte's value, in the range 0 to 255.
        Dim vehModel As Integer = Functions.GetByte(CEntity.EntityOffset.ModelID, vehicle.MemoryAddress)
        ' The model's HandlingIndex is pointed at the source entry.
        CModelInfo.writeModelInfoInt(vehModel, CModelInfo.ModelOffsets.HandlingIndex, srcHandlingID)

    End Sub
    ''' <summary>
    ''' A missing vehicle yields 0, which callers cannot tell apart from a stored value of 0.0.
    ''' </summary>
    Public Shared Function getModelHandlingFloat(ByVal veh As GTA.Vehicle, ByVal mhandling As CHandlingData.CVehicleInfo) As Single
        If Not GTA.Game.Exists(veh) Then Return 0
        Dim VehPtr As GTA.base.iAddressableObject = veh
        ' Cars use CHandlingStruct by default. Boats and bikes each override it, and because the
        ' bike test runs last, a model flagged as both ends up on CBikeHandlingStruct.
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        ' The vehicle holds a 4-byte pointer at the chosen offset, and every handling field is
        ' read relative to that pointed-to address rather than to the vehicle itself.
        Dim vehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Return Functions.GetFloat(mhandling, vehHandlingAddr)

    End Function
    ''' <summary>
    ''' The same lookup as getModelHandlingFloat, but 4 bytes at the offset are returned as an
    ''' Integer, with 0 for a missing vehicle.
    ''' </summary>
    Public Shared Function getModelHandlingInt(ByVal veh As GTA.Vehicle, ByVal mhandling As CHandlingData.CVehicleInfo) As Integer
        If Not GTA.Game.Exists(veh) Then Return 0
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Return Functions.GetInt(mhandling, VehHandlingAddr)

    End Function
    ''' <summary>
    ''' The same lookup, but only the single byte at the offset is returned, with 0 for a missing
    ''' vehicle.
    ''' </summary>
    Public Shared Function getModelHandlingByte(ByVal veh As GTA.Vehicle, ByVal mhandling As CHandlingData.CVehicleInfo) As Byte
        If Not GTA.Game.Exists(veh) Then Return 0
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Return Functions.GetByte(mhandling, VehHandlingAddr)
    End Function
    ''' <summary>
    ''' When the vehicle does not exist, this returns without writing and without signalling
    ''' failure.
    ''' </summary>
    Public Shared Sub setModelHandlingFloat(ByVal veh As GTA.Vehicle, ByVal mhandling As CHandlingData.CVehicleInfo, ByVal value As Single)
        If Not GTA.Game.Exists(veh) Then Return
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Call Functions.SetFloat(mhandling, VehHandlingAddr, value)
    End Sub
    ''' <summary>
    ''' Writes 4 bytes at the offset after the same lookup, and does nothing for a missing vehicle.
    ''' </summary>
    Public Shared Sub setModelHandlingInt(ByVal veh As GTA.Vehicle, ByVal mhandling As CHandlingData.CVehicleInfo, ByVal value As Integer)
        If Not GTA.Game.Exists(veh) Then Return
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Call Functions.SetInt(mhandling, VehHandlingAddr, value)
    End Sub
    Public Shared Function getNumberofGears(ByVal veh As GTA.Vehicle) As Integer
        ' Exit Function leaves the Integer result at its default, so a missing vehicle gives 0
        ' gears.
        If Not GTA.Game.Exists(veh) Then Exit Function
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        ' Only its first byte is read.
        Return Functions.GetByte(CVehicleInfo.m_nDriveGears, VehHandlingAddr)
    End Function
    ''' <summary>
    ''' Exposes the resolved handling base address so callers can apply their own offsets; it
    ''' returns 0 when the vehicle is missing.
    ''' </summary>
    Public Shared Function getVehicleHandlingAddress(ByVal veh As GTA.Vehicle) As Integer
        If Not GTA.Game.Exists(veh) Then Return 0
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Return VehHandlingAddr
    End Function
    Public Shared Function getVehicleName(ByVal veh As GTA.Vehicle) As String
        If veh = Nothing Then
            Return ""
        End If
        If Not GTA.Game.Exists(veh) Then Return ""
        ' The array has 17 elements, indexes 0 to 16, while the loop below fills at most indexes 0
        ' to 15.
        Dim str(16) As Char

        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Dim i As Integer = 0
        Dim last As Integer = 0
        ' Scans up to 16 bytes from offset 0 of the handling record and stops at the first byte
        ' that is neither a letter nor a digit; last keeps the index of the final accepted byte.
        ' For example, with bytes A, B, C, 0 the loop exits at i = 3 with last = 2.
        For i = 0 To 15
            str(i) = Convert.ToChar(Functions.GetByte(i, VehHandlingAddr))
            If Char.IsLetter(str(i)) = False And Char.IsNumber(str(i)) = False Then
                Exit For
            End If
            last = i
        Next
        Return (Convert.ToString(str)).Substring(0, last + 1)
    End Function
    ''' <summary>
    ''' Writes one byte at m_nDriveGears, which matches getNumberofGears reading one byte there.
    ''' </summary>
    Public Shared Sub setNumberofGears(ByVal veh As GTA.Vehicle, ByVal numberOfGears As Integer)
        If Not GTA.Game.Exists(veh) Then Return
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Call Functions.SetByte(CVehicleInfo.m_nDriveGears, VehHandlingAddr, numberOfGears)
    End Sub
    Public Shared Sub setGearRatio(ByVal veh As GTA.Vehicle, ByVal gear As GearRatio, ByVal Value As Single)
        If Not GTA.Game.Exists(veh) Then Return
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        ' The offset is m_fGearReverse plus 4 bytes per gear, so Third (3) gives 0x54 + 12 = 0x60,
        ' which is m_fGearThird.
        Call Functions.SetFloat(CVehicleInfo.m_fGearReverse + (4 * gear), VehHandlingAddr, Value)
    End Sub
    Public Shared Function getGearRatio(ByVal veh As GTA.Vehicle, ByVal gear As GearRatio) As Single
        If Not GTA.Game.Exists(veh) Then Return 0
        ' Rejecting gears above Seventh keeps the highest computed offset at 0x54 + 28 = 0x70, the
        ' last gear field.
        If gear > GearRatio.Seventh Then Return 0
        Dim VehPtr As GTA.base.iAddressableObject = veh
        Dim vehHandlingPtr As CVehicle.EntityOffset = CVehicle.EntityOffset.CHandlingStruct
        If veh.Model.isBoat Then vehHandlingPtr = CVehicle.EntityOffset.CBoatStruct
        If veh.Model.isBike Then vehHandlingPtr = CVehicle.EntityOffset.CBikeHandlingStruct
        Dim VehHandlingAddr As Integer = Functions.GetInt(vehHandlingPtr, VehPtr.MemoryAddress)
        Return Functions.GetFloat(CVehicleInfo.m_fGearReverse + (4 * gear), VehHandlingAddr)
    End Function


End Class
