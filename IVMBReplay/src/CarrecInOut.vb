' Converts car recordings between the 32-byte-per-frame .rrr file format, an in-memory list of
' frames, the game's memory and the player's vehicle. loadRRR parses a file into record (raw
' packed fields) and RealRecord (scaled floats), and also appends per-frame positions, vectors,
' pedals, steering, times and velocities to the lists of InterCom.BOTS(0). writeRRR packs record
' back into the same layout and can dump a text copy. loadRRRToMemory copies record to an address
' taken from a pool entry, and nextRRR applies one frame to the current vehicle. All four share
' the Shared record collection, so the other three have nothing to write until record holds
' frames, for example after loadRRR.
Imports GTA
Public Class CarrecInOut


    ''' <summary>
    ''' Packed form of one frame, in the order and widths of the file: Time at byte 0, three UInt16
    ''' velocities at 4, 6 and 8, the right and top vectors as signed bytes at 10 to 15, steering at
    ''' 16, gas, brake and handbrake at 17 to 19, and three Single positions at 20, 24 and 28, for
    ''' 32 bytes in all.
    ''' </summary>
    Public Structure CarRec
        Public Time As UInt32 ' 4 bytes
        Public velocityX, velocityY, velocityZ As UInt16
        Public XYZRightX, XYZRightY, XYZRightZ As SByte
        Public XYZTopX, XYZTopY, XYZTopZ As SByte
        Public SteeringAngle As SByte
        Public GasPedalPower, BreakPedalPower, Handbrake As Byte
        Public PositionX, PositionY, PositionZ As Single
    End Structure

    ''' <summary>
    ''' Same frame with each field turned into a Single by loadRRR: velocities divided by 16383.5,
    ''' vector bytes by 127, steering by 20, and gas and brake by 100; Handbrake and position are
    ''' copied unchanged.
    ''' </summary>
    Public Structure CarRecReal
        Public Time As UInt32 ' 4 bytes
        Public velocityX, velocityY, velocityZ As Single
        Public XYZRightX, XYZRightY, XYZRightZ As Single
        Public XYZTopX, XYZTopY, XYZTopZ As Single
        Public SteeringAngle As Single
        Public GasPedalPower, BreakPedalPower, Handbrake As Single
        Public PositionX, PositionY, PositionZ As Single
    End Structure

    ''' <summary>
    ''' Frames shared by every method here; loadRRR replaces its contents, and writeRRR,
    ''' loadRRRToMemory and nextRRR read it in order or by index.
    ''' </summary>
    Public Shared record As New Collections.ObjectModel.Collection(Of CarRec)
    Public Shared RealRecord As New Collections.ObjectModel.Collection(Of CarRecReal)
    Public Shared PoolPtr As Integer = &H11DB160

    Public Shared tBVEH As BVeh = New BVeh()

    ''' <summary>
    ''' Last frame index whose position nextRRR applied; it starts at 0.
    ''' </summary>
    Private Shared L_REC As Integer = 0

    ''' <summary>
    ''' When True, writeRRR also writes a space-separated .txt copy next to the .rrr file.
    ''' </summary>
    Public Shared DumpText As Boolean = True


    ''' <summary>
    ''' Returns True once every frame is written; if a write throws, the message is printed and the
    ''' function falls through to its default result, False.
    ''' </summary>
    Public Shared Function loadRRRToMemory(ByVal target As Integer) As Boolean

        ' The destination is the Integer stored 4 bytes into the 16-byte entry for target in the
        ' pool at base plus PoolPtr; for target 3 that is offset 52. This read happens before the
        ' target-0 check below.
        Dim addr As Integer = MemBiter.Functions.GetInt(target * 16 + 4, CUInt(MemBiter.Functions.getBase2() + PoolPtr))

        If target = 0 Then Return False
        Try

            Dim i As Integer = 0


            ' Each frame goes to addr plus i, with i stepping by 32, so the memory block gets the
            ' file's frame layout.
            For Each TCarRec In record
                MemBiter.Functions.SetUnsignedInt(i, CUInt(addr), TCarRec.Time)
                MemBiter.Functions.SetUInt16(i + 4, CUInt(addr), TCarRec.velocityX)
                MemBiter.Functions.SetUInt16(i + 6, CUInt(addr), TCarRec.velocityY)
                MemBiter.Functions.SetUInt16(i + 8, CUInt(addr), TCarRec.velocityZ)

                MemBiter.Functions.SetSChar(i + 10, CUInt(addr), TCarRec.XYZRightX)
                MemBiter.Functions.SetSChar(i + 11, CUInt(addr), TCarRec.XYZRightY)
                MemBiter.Functions.SetSChar(i + 12, CUInt(addr), TCarRec.XYZRightZ)

                MemBiter.Functions.SetSChar(i + 13, CUInt(addr), TCarRec.XYZTopX)
                MemBiter.Functions.SetSChar(i + 14, CUInt(addr), TCarRec.XYZTopY)
                MemBiter.Functions.SetSChar(i + 15, CUInt(addr), TCarRec.XYZTopZ)

                MemBiter.Functions.SetSChar(i + 16, CUInt(addr), TCarRec.SteeringAngle)

                Dim ttm As Integer = TCarRec.GasPedalPower
                ' Gas is capped at 254, so a recorded 255 is written as 254.
                If (ttm > 254) Then
                    ttm = 254
                End If

                MemBiter.Functions.SetByte(i + 17, CUInt(addr), CByte(ttm))

                If (TCarRec.BreakPedalPower > 0) Then
                    ttm = 128
                Else
                    ttm = 32
                End If

                MemBiter.Functions.SetByte(i + 18, CUInt(addr), TCarRec.BreakPedalPower)
                MemBiter.Functions.SetByte(i + 19, CUInt(addr), TCarRec.Handbrake)

                MemBiter.Functions.SetFloat(i + 20, CUInt(addr), TCarRec.PositionX)
                MemBiter.Functions.SetFloat(i + 24, CUInt(addr), TCarRec.PositionY)
                ' Only the Z position is shifted, by Common.FloatValue; X and Y are written as
                ' recorded.
                MemBiter.Functions.SetFloat(i + 28, CUInt(addr), TCarRec.PositionZ + Common.FloatValue)


                i += 32



            Next
            Return True
        Catch ex As Exception
            Game.Console.Print("error: " + ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Returns the file's length in bytes on success and 0 when the folder or the file is missing;
    ''' the frames end up in record, RealRecord and bot 0's REC_ lists.
    ''' </summary>
    Public Shared Function loadRRR(ByVal fl As String) As Integer

        Game.Console.Print("Trying to load record " + fl)

        ' Bot 0 is released and its drivers cleared before any check, so this happens even when
        ' the load then fails.
        InterCom.BOTS(0).Release()
        InterCom.BOTS(0).DRIVERS.Clear()

        If Not System.IO.Directory.Exists(Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR) Then
            DrawHUD.showInfo("Please create ~g~recordings ~w~in your scripts", True, 5000)
            Game.Console.Print("error in folder " & Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR)
            Return 0
        End If

  


        record.Clear()

        Dim fNew As String = fl

        ' The slot name is zero-padded to three characters: 7 becomes 007, 42 becomes 042, and
        ' longer names are kept.
        If fNew.Length = 1 Then fNew = "00" & fNew
        If fNew.Length = 2 Then fNew = "0" & fNew

        If Not System.IO.File.Exists(Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR & "carrec" & fNew & ".rrr") Then
            Game.Console.Print("error in folder")
            Return 0
        End If

        Dim B() As Byte = System.IO.File.ReadAllBytes(Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR & "carrec" & fNew & ".rrr")

        Dim rPos As Integer = 0
        Dim iCount As Integer = 0

        record.Clear()
        RealRecord.Clear()

        Dim TRecord As New CarRec()

        Game.Console.Print("File size:: " & B.Length)

        ' Reads whole frames only. writeRRR adds one trailing byte, so a 2-frame file is 65 bytes
        ' and frames at 0 and 32 are read, as they are from a 64-byte file without that byte.
        While rPos <= B.Length - 32

            Dim RealRec As CarRecReal = New CarRecReal()


            System.Console.Write(iCount)
            iCount = 0
            ' Walks iCount from 0 to 28 over the frame's bytes; only the offsets where a field
            ' starts match a Case, and the rest pass through with no effect, so each multi-byte
            ' field is read once.
            Do

                Select Case iCount
                    Case 0

                        Dim vTime() As UInteger = {0, 0, 0, 0}

                        ' Copies 4 bytes into the first UInteger, taking the file's byte order to
                        ' be the machine's.
                        System.Buffer.BlockCopy(B, 0 + rPos, vTime, 0, 4)

                        Game.Console.Print(vTime(0))

                        TRecord.Time = vTime(0)
                        RealRec.Time = vTime(0)
                    Case 4

                        Dim vVelocity() As UShort = {0, 0, 0, 0}

                        System.Buffer.BlockCopy(B, 4 + rPos, vVelocity, 0, 2)

                        TRecord.velocityX = vVelocity(0)
                        ' Velocity is scaled by 16383.5: a raw 32767 gives 2.0 and 16384 gives
                        ' about 1.00003.
                        RealRec.velocityX = CSng((vVelocity(0) / 16383.5))

                        Exit Select
                    Case 6

                        Dim vVelocity() As UShort = {0, 0, 0, 0}

                        System.Buffer.BlockCopy(B, 6 + rPos, vVelocity, 0, 2)

                        TRecord.velocityY = vVelocity(0)

                        RealRec.velocityY = CSng((vVelocity(0) / 16383.5))

                        Exit Select
                    Case 8

                        Dim vVelocity() As UShort = {0, 0, 0, 0}

                        System.Buffer.BlockCopy(B, 8 + rPos, vVelocity, 0, 2)

                        TRecord.velocityZ = vVelocity(0)
                        RealRec.velocityZ = CSng(vVelocity(0) / 16383.5)




                        Exit Select
                    Case 10

                        ' Turns the unsigned byte into a signed value by hand: 200 becomes -56,
                        ' while 100 stays 100.
                        TRecord.XYZRightX = IIf(B(rPos + iCount) < 128, B(rPos + iCount), B(rPos + iCount) - 256)
                        ' The scaled copy uses the unsigned byte, so 200 gives about 1.575 rather
                        ' than a negative value.
                        RealRec.XYZRightX = Single.Parse(B(rPos + iCount) / 127.0)

                        Exit Select
                    Case 11

                        TRecord.XYZRightY = IIf(B(rPos + iCount) < 128, B(rPos + iCount), B(rPos + iCount) - 256)
                        RealRec.XYZRightY = Single.Parse(B(rPos + iCount) / 127.0)
                        Exit Select
                    Case 12
                        TRecord.XYZRightZ = IIf(B(rPos + iCount) < 128, B(rPos + iCount), B(rPos + iCount) - 256)
                        RealRec.XYZRightZ = Single.Parse(B(rPos + iCount) / 127.0)
                        Exit Select
                    Case 13
                        TRecord.XYZTopX = IIf(B(rPos + iCount) < 128, B(rPos + iCount), B(rPos + iCount) - 256)
                        RealRec.XYZTopX = Single.Parse(B(rPos + iCount) / 127.0)
                        Exit Select
                    Case 14
                        TRecord.XYZTopY = IIf(B(rPos + iCount) < 128, B(rPos + iCount), B(rPos + iCount) - 256)
                        RealRec.XYZTopY = Single.Parse(B(rPos + iCount) / 127.0)

                        Exit Select
                    Case 15
                        TRecord.XYZTopZ = IIf(B(rPos + iCount) < 128, B(rPos + iCount), B(rPos + iCount) - 256)
                        RealRec.XYZTopZ = Single.Parse(B(rPos + iCount) / 127.0)
                        Exit Select
                    Case 16
                        TRecord.SteeringAngle = IIf(B(rPos + iCount) < 128, B(rPos + iCount), B(rPos + iCount) - 256)
                        ' Steering is divided by 20 here, while REC_STEER below divides the signed
                        ' value by 127 and then by 10.
                        RealRec.SteeringAngle = Single.Parse(B(rPos + iCount) / 20.0)

                        Exit Select
                    Case 17

                        TRecord.GasPedalPower = B(rPos + iCount)
                        RealRec.GasPedalPower = Single.Parse(B(rPos + iCount) / 100.0)
                        Exit Select
                    Case 18
                        TRecord.BreakPedalPower = B(rPos + iCount)
                        RealRec.BreakPedalPower = Single.Parse(B(rPos + iCount) / 100.0)
                        Exit Select
                    Case 19
                        TRecord.Handbrake = B(rPos + iCount)
                        ' Handbrake is kept as the raw byte, unscaled.
                        RealRec.Handbrake = B(rPos + iCount)
                        Exit Select
                    Case 20

                        Dim vPosition() As Single = {0, 0, 0, 0}
                        System.Buffer.BlockCopy(B, 20 + rPos, vPosition, 0, 4)

                        TRecord.PositionX = vPosition(0)
                        RealRec.PositionX = vPosition(0)
                        Exit Select
                    Case 24

                        Dim vPosition() As Single = {0, 0, 0, 0}
                        System.Buffer.BlockCopy(B, 24 + rPos, vPosition, 0, 4)

                        TRecord.PositionY = vPosition(0)
                        RealRec.PositionY = vPosition(0)
                        Exit Select
                    Case 28

                        Dim vPosition() As Single = {0, 0, 0, 0}
                        System.Buffer.BlockCopy(B, 28 + rPos, vPosition, 0, 4)

                        TRecord.PositionZ = vPosition(0)
                        RealRec.PositionZ = vPosition(0)
                        Exit Select
                End Select


                iCount = iCount + 1

            Loop While iCount <= 28

            ' One entry is added per frame to each of bot 0's REC_ lists, so they stay
            ' index-aligned with record; speed and heading are filled with 0.
            InterCom.BOTS(0).REC_POS.Add(New Vector3(TRecord.PositionX, TRecord.PositionY, TRecord.PositionZ))
            InterCom.BOTS(0).REC_SPEED.Add(0)
            InterCom.BOTS(0).REC_HEAD.Add(0)
            InterCom.BOTS(0).REC_RXYZ.Add(New Vector3(TRecord.XYZRightX, TRecord.XYZRightY, TRecord.XYZRightZ))
            InterCom.BOTS(0).REC_TXYZ.Add(New Vector3(TRecord.XYZTopX, TRecord.XYZTopY, TRecord.XYZTopZ))

            ' Pedals are scaled by 100, so a gas byte of 50 becomes 0.5; the handbrake byte is
            ' passed as is.
            InterCom.BOTS(0).REC_PEDALS.Add(New PEDALS(CSng(TRecord.GasPedalPower / 100.0), CSng(TRecord.BreakPedalPower / 100.0), TRecord.Handbrake))
            ' A steering byte of 127 gives 127 / 127 / 10 = 0.1, and -64 gives about -0.05.
            InterCom.BOTS(0).REC_STEER.Add(CSng((TRecord.SteeringAngle / 127.0) / 10))

            Dim hashItem As ExtraMenu.HashContainer = New ExtraMenu.HashContainer()
            ' Time goes in through the container's UInt32 and comes out through its Int32, so
            ' REC_TIME receives an Integer.
            hashItem.UInt32 = TRecord.Time
            InterCom.BOTS(0).REC_TIME.Add(hashItem.Int32)




            InterCom.BOTS(0).REC_VELOCITY.Add(New Vector3(TRecord.velocityX, TRecord.velocityY, TRecord.velocityZ))

            ' TRecord is a structure, so Add stores a copy and the same variable can be reused for
            ' the next frame.
            record.Add(TRecord)
            RealRecord.Add(RealRec)
            rPos = rPos + 32

            iCount = 0

        End While

        Dim d() As Byte = {0, 0, 0, 0}
        ' Reads the file's last byte only for the console; for a file from writeRRR this is the
        ' trailing zero.
        System.Buffer.BlockCopy(B, B.Length - 1, d, 0, 1)

        Game.Console.Print("Extra byte: " & d(0))

        Return B.Length

    End Function

    ''' <summary>
    ''' Values above 1 are wrapped down by 2, so 1.5 becomes -0.5; anything at or below 1 is
    ''' returned unchanged.
    ''' </summary>
    Public Shared Function getRealVecValue(ByVal sIn As Single) As Single

        Dim vi As Single = sIn
        If (vi > 1) Then
            vi = vi - 2
        End If

        Return vi
    End Function

    ''' <summary>
    ''' Applies record's frame at frameIndex to the player's current vehicle; an index at or past the
    ''' end does nothing.
    ''' </summary>
    Public Shared Sub nextRRR(ByVal frameIndex As Integer)

        ' The vehicle is read before the range check, and its address is used for every write
        ' below.
        Dim veh As Base.iAddressableObject = Game.LocalPlayer.Character.CurrentVehicle

        If (record.Count > frameIndex) Then


            ' The right vector goes to offsets 0, 4 and 8 and the top vector to 16, 20 and 24 of
            ' the block whose address is stored at offset 32 of the vehicle.
            Dim matrixAddress As Integer = MemBiter.Functions.GetInt(&H20, CUInt(veh.MemoryAddress))

            Dim vecValue As Double = record.Item(frameIndex).XYZRightX / 127.0
            If (vecValue > 1) Then
                vecValue = vecValue - 2
            End If
            MemBiter.Functions.SetFloat(&H0, CUInt(matrixAddress), CSng(vecValue))
            MemBiter.Functions.SetFloat(&H4, CUInt(matrixAddress), getRealVecValue(CSng(record.Item(frameIndex).XYZRightY / 127.0)))
            MemBiter.Functions.SetFloat(&H8, CUInt(matrixAddress), getRealVecValue(CSng(record.Item(frameIndex).XYZRightZ / 127.0)))

            MemBiter.Functions.SetFloat(&H10, CUInt(matrixAddress), getRealVecValue(CSng(record.Item(frameIndex).XYZTopX / 127.0)))
            MemBiter.Functions.SetFloat(&H14, CUInt(matrixAddress), getRealVecValue(CSng(record.Item(frameIndex).XYZTopY / 127.0)))
            MemBiter.Functions.SetFloat(&H18, CUInt(matrixAddress), getRealVecValue(CSng(record.Item(frameIndex).XYZTopZ / 127.0)))

            Game.Console.Print(CStr(record.Item(frameIndex).XYZRightX / 127.0))
            Game.Console.Print(CStr(record.Item(frameIndex).XYZRightY / 127.0))
            Game.Console.Print(CStr(record.Item(frameIndex).XYZRightZ / 127.0))

            Game.Console.Print(record.Item(frameIndex).PositionX & " : " & record.Item(frameIndex).PositionY & " : " & record.Item(frameIndex).PositionZ)

            ' Position and speed are set only when the frame index changes; because L_REC starts
            ' at 0, a first call with frameIndex 0 does not move the car.
            If (L_REC <> frameIndex) Then
                Game.LocalPlayer.Character.CurrentVehicle.Position = New Vector3(record.Item(frameIndex).PositionX, record.Item(frameIndex).PositionY, record.Item(frameIndex).PositionZ)
                L_REC = frameIndex
                ' Speed comes from velocityX alone, with the load scale, so the Y and Z velocities
                ' do not affect it.
                Game.LocalPlayer.Character.CurrentVehicle.Speed = CSng(record.Item(frameIndex).velocityX / 16383.5)
            End If


            ' The same steering byte is written twice with different scales: a byte of 64 gives
            ' 3.2 at this offset and about 0.504 at the next.
            MemBiter.Functions.SetFloat(4312, CUInt(veh.MemoryAddress), CSng(record.Item(frameIndex).SteeringAngle / 20.0))
            MemBiter.Functions.SetFloat(4308, CUInt(veh.MemoryAddress), CSng(record.Item(frameIndex).SteeringAngle / 127.0))
            MemBiter.Functions.SetFloat(4324, CUInt(veh.MemoryAddress), CSng(record.Item(frameIndex).GasPedalPower / 100.0))

        End If

    End Sub

    Private REC_POS As Object


    ''' <summary>
    ''' Packs record into the 32-byte layout and writes it as carrec plus the name plus .rrr; an
    ''' empty record writes nothing.
    ''' </summary>
    Public Shared Sub writeRRR(Optional ByVal toFile As String = "")

        Dim i As Int32 = 0


        If (record.Count = 0) Then Exit Sub
        ' VB array bounds are inclusive, so this holds 32 * Count + 1 bytes.
        Dim TmpBuf(32 * record.Count) As Byte

        While i < record.Count

            Dim CRec As CarRec = record(i)

            Dim TBuffer() As UInteger = {CRec.Time}
            ' Each field is copied to the same offset loadRRR reads it from, through a one-element
            ' array of its own type.
            System.Buffer.BlockCopy(TBuffer, 0, TmpBuf, 32 * i + 0, 4)

            Dim TBufferS() As UShort = {CRec.velocityX}
            System.Buffer.BlockCopy(TBufferS, 0, TmpBuf, 32 * i + 4, 2)
            TBufferS = New UShort() {CRec.velocityY}
            System.Buffer.BlockCopy(TBufferS, 0, TmpBuf, 32 * i + 6, 2)
            TBufferS = New UShort() {CRec.velocityZ}
            System.Buffer.BlockCopy(TBufferS, 0, TmpBuf, 32 * i + 8, 2)

            Dim TBufferSC() As SByte = {CRec.XYZRightX}
            System.Buffer.BlockCopy(TBufferSC, 0, TmpBuf, 32 * i + 10, 1)
            TBufferSC = New SByte() {CRec.XYZRightY}
            System.Buffer.BlockCopy(TBufferSC, 0, TmpBuf, 32 * i + 11, 1)
            TBufferSC = New SByte() {CRec.XYZRightZ}
            System.Buffer.BlockCopy(TBufferSC, 0, TmpBuf, 32 * i + 12, 1)

            TBufferSC = New SByte() {CRec.XYZTopX}
            System.Buffer.BlockCopy(TBufferSC, 0, TmpBuf, 32 * i + 13, 1)
            TBufferSC = New SByte() {CRec.XYZTopY}
            System.Buffer.BlockCopy(TBufferSC, 0, TmpBuf, 32 * i + 14, 1)
            TBufferSC = New SByte() {CRec.XYZTopZ}
            System.Buffer.BlockCopy(TBufferSC, 0, TmpBuf, 32 * i + 15, 1)

            TBufferSC = New SByte() {CRec.SteeringAngle}
            System.Buffer.BlockCopy(TBufferSC, 0, TmpBuf, 32 * i + 16, 1)

            Dim TBufferB() As Byte = {CRec.GasPedalPower}
            System.Buffer.BlockCopy(TBufferB, 0, TmpBuf, 32 * i + 17, 1)
            TBufferB = New Byte() {CRec.BreakPedalPower}
            System.Buffer.BlockCopy(TBufferB, 0, TmpBuf, 32 * i + 18, 1)
            TBufferB = New Byte() {CRec.Handbrake}
            System.Buffer.BlockCopy(TBufferB, 0, TmpBuf, 32 * i + 19, 1)

            Dim TBufferF() As Single = {CRec.PositionX}
            System.Buffer.BlockCopy(TBufferF, 0, TmpBuf, 32 * i + 20, 4)
            TBufferF = New Single() {CRec.PositionY}
            System.Buffer.BlockCopy(TBufferF, 0, TmpBuf, 32 * i + 24, 4)
            TBufferF = New Single() {CRec.PositionZ}
            System.Buffer.BlockCopy(TBufferF, 0, TmpBuf, 32 * i + 28, 4)
            i = i + 1
        End While

        Dim fNew As String = RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT)
        If (fNew.Length = 1) Then
            fNew = "00" & fNew
        End If
        If (fNew.Length = 2) Then
            fNew = "0" & fNew
        End If
        ' A non-empty toFile replaces the padded slot name and is used without padding.
        If toFile <> "" Then
            fNew = toFile
        End If
        ' FileMode.Create truncates any existing file of that name.
        Using rBinaryWriteData As New IO.BinaryWriter(IO.File.Open(Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR & "carrec" & fNew & ".rrr", IO.FileMode.Create))

            For Each b As Byte In TmpBuf
                rBinaryWriteData.Write(b)
            Next

        End Using

        Game.Console.Print("Exported to carrec" & fNew & ".rrr")

        If (DumpText) Then
            If System.IO.File.Exists(Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR & "carrec" & fNew & ".txt") Then
                System.IO.File.Delete(Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR & "carrec" & fNew & ".txt")
            End If
            Dim textWriter As New IO.StreamWriter(Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR & "carrec" & fNew & ".txt")
            For Each trecD As CarRec In record


                ' Each line repeats the scaling used on load, except steering, which is divided by
                ' 10 here.
                textWriter.WriteLine(trecD.Time.ToString() & " " & trecD.velocityX / 16383.5 & " " & _
                                           trecD.velocityY / 16383.5 & " " & trecD.velocityZ / 16383.5 & " " & _
                                           trecD.XYZRightX / 127.0 & " " & trecD.XYZRightY / 127.0 & " " & _
                                           trecD.XYZRightZ / 127.0 & " " & trecD.XYZTopX / 127.0 & " " & _
                                           trecD.XYZTopY / 127.0 & " " & trecD.XYZTopZ / 127.0 & " " & _
                                           trecD.SteeringAngle / 100.0 * 10 & " " & trecD.GasPedalPower / 100.0 & _
                                           " " & trecD.BreakPedalPower / 100.0 & " " & trecD.Handbrake & " " & _
                                              trecD.PositionX & " " & trecD.PositionY & " " & trecD.PositionZ)

            Next
            textWriter.Close()
            Game.Console.Print("Dumped to carrec" & fNew & ".txt")
            ' The message shows the slot name unpadded, as stored in PATH_FILE.
            DrawHUD.showInfo("File " & RRR_Common.PATH_FILE(RRR_Common.RRR_SLOT) & " successfully written", False, 5000)
        End If
    End Sub

End Class
