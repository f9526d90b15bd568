' Loads car recording files into a table of 50 playback slots in game memory, reads points back
' out of that memory, and resets the replay's world and per-driver state. Each slot is 16 bytes
' past Functions.getBase2 + PoolPtr, with a data pointer at +4, a byte size at +8 and a status at
' +C, and each recorded point is 32 bytes. loadRRRFromFile and getNewRRRSlotAddress fill a slot,
' and the read functions index into it by point number. The read helpers return zeros when the
' slot's status is outside their accepted range or its pointer is 0. loadDriverSlots rebuilds the
' per-driver lists, and clearAllData ends by calling it, so those lists hold default entries after
' a full reset.
Imports IVMB_Replay.CarrecInOut
Imports MemBiter
Imports System.Math
Imports System.Collections.ObjectModel
Imports System.IO
Imports GTA

Module RRR_FileData

    Class TRACK_INFO

    End Class

    ''' <summary>
    ''' Pairs a recording with one string identifier; instances live in RecordRegistry, which
    ''' clearAll empties.
    ''' </summary>
    Class ExtendedRecord
        Public FileID As String = "" 'tracks file name

        Public Sub New(ByVal ID As String)
            FileID = ID
        End Sub
    End Class

    ''' <summary>
    ''' Emptied by every clearAll call; nothing in this module adds to it.
    ''' </summary>
    Public RecordRegistry As New ObjectModel.Collection(Of ExtendedRecord)
    Public TXT_DISCLAIMER As String

    ''' <summary>
    ''' Filled by reloadDisclaimer with trimmed, non-blank lines of the text file, and cleared at
    ''' the start of each reload even when the file is missing.
    ''' </summary>
    Public TXT_DISPLAIMER_LINES As New Collection(Of String)
    Public CURRENT_CAM_ID As Integer
    Public WORLD_CAM_OFF As Vector3
    Public PREV_CAM_ID As Integer
    ''' <summary>
    ''' reloadDisclaimer sets MAX_LINES to the number of non-empty separated pieces minus one, so a
    ''' text with three pieces gives 2.
    ''' </summary>
    Public TXT_C_LINE, MAX_LINES As Integer
    ''' <summary>
    ''' Index of the recorded point the web camera sits on in moveAroundPath; it stays between 0 and
    ''' the walked slot's point count minus one.
    ''' </summary>
    Public movePath As Integer
    ''' <summary>
    ''' Set to True when moveAroundPath runs off the end of the path and restarts at point 0.
    ''' </summary>
    Public isFirst As Boolean
    Public lastDisclaimer As String
    ''' <summary>
    ''' Picks the grid layout in addPolePositions: 2 gives a two-column stagger, and any other value
    ''' gives rows of three.
    ''' </summary>
    Public pPosStyle As Integer
    ''' <summary>
    ''' e(0) is the recording file number and e(1) the slot, 1 to 50, and both must be whole
    ''' numbers. Returns False on any refusal, since each Return 0 converts to False, and True once
    ''' the file is in memory.
    ''' </summary>
    Public Function loadRRRFromFile(ByVal e As ParameterCollection) As Boolean

        ' Both the file number and the slot are needed; with fewer parameters the function refuses
        ' without any message.
        If e.Count < 2 Then
            Return False
        End If
        Dim RRR, LoadedRRR, slot, status As Integer
        If Not Integer.TryParse(e(0), RRR) Or Not Integer.TryParse(e(1), slot) Then
            Return False
        End If
        If slot < 1 Or slot > 50 Then
            Return False
        End If

        ' This function writes status 1 after a load, so a higher value is treated as a playback
        ' still running in that slot.
        status = Functions.GetInt(slot * 16 + 12, Functions.getBase2 + PoolPtr)
        If status > 1 Then
            GTA.Game.Console.Print("Wait until playback is finished. Code: " & slot & " : " & status)


            Return 0
        End If

        ' Resets the per-driver lists before the remaining checks, so a later refusal still leaves
        ' them reset.
        loadDriverSlots()
        RRR_DANGEROUS_CURVES.Clear()
        RRR_ULTRA_DANGEROUS_CURVES.Clear()
        ' The name is padded from the raw text of e(0), not from the parsed number, to three
        ' digits: "7" becomes "007" and "42" becomes "042", while longer text is used as is.
        Dim fname As String = e(0)
        If fname.Length = 1 Then fname = "00" & fname
        If fname.Length = 2 Then fname = "0" & fname

        GTA.Game.Console.Print("Trying to load file: carrec" & fname & ".rrr")
        ' The file must sit in the scripts folder under bot 0's PATH_DIR and be named carrec, then
        ' the padded number, then .rrr.
        If Not File.Exists(GTA.Game.InstallFolder + "\" + "scripts\" + InterCom.BOTS(0).PATH_DIR + "carrec" + fname + ".rrr") Then
            GTA.Game.Console.Print("File does not exists at " & GTA.Game.InstallFolder + "\" + "scripts\" + InterCom.BOTS(0).PATH_DIR + "carrec" + fname + ".rrr")
            showInfo("File does not exists", False, 5000)
            Return 0
        End If

        ' A nonzero data pointer means the slot still holds a recording, which clearRecMem must
        ' empty first.
        Dim currentPtr As Integer = Functions.GetInt(slot * 16 + &H4, Functions.getBase2 + PoolPtr)
        If currentPtr <> 0 Then
            GTA.Game.Console.Print("Clear slot before loading another file.")
            showInfo("Clear slot before loading another file.", False, 5000)
            Return 0
        End If
        If InterCom.BOTS.Count > 0 Then PATH_FILE(slot) = fname
        ' loadRRR reads the file into CarrecInOut.record and returns its size; 0 is taken as a bad
        ' or damaged file.
        LoadedRRR = loadRRR(RRR)
        If LoadedRRR = 0 Then
            GTA.Game.Console.Print("Invalid file size or file corrupted")
            Return 0
        End If


        ' When checkNull reports 0 for the slot, its earlier pointer is released before a new
        ' block is requested.
        If Functions.checkNull(slot) = 0 Then
            Functions.releaseRRRPointer(slot)
        End If

        ' The block is sized by the number of points just loaded, and the header below uses the
        ' same count: for 500 points the size field becomes 16000 bytes and the status becomes 1.
        Dim CurPtr As Integer = Functions.getPtrEmptyRecording(slot, CarrecInOut.record.Count)
        GTA.Game.Console.Print("Trying with size: " & LoadedRRR)


        Functions.SetInt(slot * 16 + &H4, Functions.getBase2 + PoolPtr, CurPtr)
        Functions.SetInt(slot * 16 + &H8, Functions.getBase2 + PoolPtr, CarrecInOut.record.Count * 32)
        Functions.SetInt(slot * 16 + &HC, Functions.getBase2 + PoolPtr, 1)
        ' The points are copied only after the header is set, and the reads that follow depend on
        ' it: CHECKPOINT_PT takes point 0, and TOTAL_TIME takes the time stored in the last point.
        loadRRRToMemory(slot)
        CHECKPOINT_PT = readPosFromMemory(slot, 0)
        checkDangerousCurves(e)
        RRRBot.NEW_RRR_LIST(slot).TOTAL_TIME = readTimeFromMemory(slot, CarrecInOut.record.Count - 1)

        GTA.Game.Console.Print("Succesfully written RRR to RAM")
        ' getTotalDistance works in the recording's position units, and its result is divided by
        ' 1000 for the kilometre figure.
        GTA.Game.Console.Print("Track has length of : " & getTotalDistance(slot) / 1000 & " kilometers")
        GTA.Game.Console.Print("Track has " & RRR_DANGEROUS_CURVES.Count & " slow curves.")
        Return 1
    End Function

    ''' <summary>
    ''' Steps the web camera one recorded point along slot id's path. It places the camera one unit
    ''' above point movePath, aims it at the next point, then moves movePath forward when dir is 1
    ''' and back otherwise. Nothing happens when WEB_CAM does not exist or the slot status is
    ''' outside 1 to 99.
    ''' </summary>
    Public Sub moveAroundPath(ByVal id As Integer, ByVal dir As Integer)
        Dim status As Integer
        Dim result As Integer = 0
        status = Functions.GetInt(id * 16 + &HC, Functions.getBase2 + PoolPtr)

        If Not Game.Exists(WEB_CAM) Then Exit Sub

        If (status >= 1 And status < 100) Then
            Dim TOT_COUNT As Integer = getTotalRecCount(id)
            Dim currentPtr As Integer = Functions.GetInt(id * 16 + &H4, Functions.getBase2 + PoolPtr)
            If currentPtr = 0 Then Exit Sub
            ' With 10 points, a forward call at movePath 8 shows point 8 facing point 9 and sets
            ' movePath to 9. The next call fails this test, resets movePath to 0 and sets isFirst
            ' without moving the camera.
            If movePath + 1 < TOT_COUNT Then
                Dim pos, pos2 As Vector3
                pos = readPosFromMemory(id, movePath)
                pos2 = readPosFromMemory(id, movePath + 1)
                ' Only the camera position is lifted, so the direction runs from the raised point
                ' toward the unraised next point.
                pos.Z += 1
                WEB_CAM.Position = pos
                WEB_CAM.Direction = pos2 - pos
                If dir = 1 Then movePath += 1
                If dir <> 1 Then
                    ' Stepping back from point 0 wraps to the last view, from the point before
                    ' the last toward the last.
                    If movePath - 1 < 0 Then
                        movePath = TOT_COUNT - 2
                    Else
                        movePath -= 1
                    End If
                End If


            Else
                movePath = 0
                isFirst = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Resets bot 0's recording, player and editing state and drops all checkpoints. It then
    ''' deletes every existing vehicle except the player's current one and every ped except the
    ''' player; mission-required vehicles and peds are kept unless delAll is True.
    ''' </summary>
    Public Sub clearAll(Optional ByVal delAll As Boolean = False)
        InterCom.BOTS(0).REC_CURRENT(0) = 0
        InterCom.BOTS(0).PLAYER_CURRENT = 0
        InterCom.BOTS(0).FROZEN = False
        InterCom.BOTS(0).EDITING = False
        InterCom.BOTS(0).Release()
        RecordRegistry.Clear()
        is_Mixed_Rec = False
        If Not InterCom.EDIT_CHECKPOINT Is Nothing Then InterCom.EDIT_CHECKPOINT.Delete()
        InterCom.EDIT_CHECKPOINT = Nothing
        If InterCom.CHECKPOINTS.Count > 0 Then
            For Each item In InterCom.CHECKPOINTS
                item.Delete()
            Next
            InterCom.CHECKPOINTS.Clear()
        End If
        '==================== CLEAR ALL LEFTOVER VEHICLES ======================
        Dim vehicle_pool As Vehicle()
        vehicle_pool = World.GetAllVehicles

        For Each vehicle As Vehicle In vehicle_pool
            ' Read left to right, the test is (exists and not the player's vehicle) AndAlso (not
            ' mission-required or delAll).
            If Game.Exists(vehicle) And _
                vehicle <> Game.LocalPlayer.Character.CurrentVehicle AndAlso _
                (Not vehicle.isRequiredForMission Or _
                (delAll = True)) Then
                vehicle.Delete()
            End If
        Next
        '==================== CLEAR ALL LEFTOVER PEDS ======================
        Dim pedPool As Ped()
        pedPool = World.GetAllPeds

        For Each p As Ped In pedPool
            If Game.Exists(p) And p <> Game.LocalPlayer.Character AndAlso (p.isRequiredForMission = False Or delAll = True) Then
                p.Delete()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads the named text file from scripts\mbreplay, with spaces in the name turned into
    ''' underscores. Returns True whenever the file exists and False otherwise, since 1 and 0
    ''' convert to those values.
    ''' </summary>
    Public Function reloadDisclaimer(Optional ByVal Location As String = "r3play_readme.txt") As Boolean
        TXT_DISPLAIMER_LINES.Clear()
        If System.IO.File.Exists(Game.InstallFolder + "\scripts\mbreplay\" + Location.Replace(" ", "_")) Then
            Dim s As String = System.IO.File.ReadAllText(Game.InstallFolder + "\scripts\mbreplay\" + Location.Replace(" ", "_"))
            ' Only text containing ~n~ fills TXT_DISPLAIMER_LINES. The ~n~ pieces just set
            ' MAX_LINES, and the shown lines come from splitting on line feeds.
            If s.Contains("~n~") Then
                Dim words = s.Split(New String() {"~n~"}, StringSplitOptions.RemoveEmptyEntries)
                MAX_LINES = words.Length - 1
                If s.Contains(vbLf) Then
                    Dim lines = s.Split(vbLf)
                    If lines.Length > 0 Then
                        For Each line As String In lines
                            ' A line such as {background:true} loses its braces and splits at the
                            ' colon, and the text after the colon sets GTAMenu.LONG_BACK. A value
                            ' that does not parse leaves LONG_BACK unchanged, and the line itself
                            ' is never shown.
                            If line.Contains("{background:") Then
                                Dim stat As Boolean = False
                                line = line.Replace("}", "")
                                line = line.Replace("{", "")
                                Dim lst = line.Split(New Char() {":"})
                                If Boolean.TryParse(lst(1), stat) Then
                                    GTAMenu.LONG_BACK = stat
                                End If
                            Else
                                If (line.Trim <> "") Then
                                    TXT_DISPLAIMER_LINES.Add(line.Trim)
                                End If
                            End If
                        Next
                    End If
                End If
            ElseIf s.Contains(vbCrLf) Or s.Contains(vbLf) Then
                Dim words = s.Split(New Char() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim lines = s.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                MAX_LINES = words.Length - 1
                If lines.Length > 0 Then
                End If
                s = TXT_DISCLAIMER.Replace(vbCrLf, "~n~")
                s = TXT_DISCLAIMER.Replace(vbLf, "~n~")
            End If
            Return 1
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Empties slot ID by zeroing its pointer, size and status words, then clears the player's
    ''' tasks and the whole loadedRecAddresses list. Slots outside 1 to 50 are refused, and so is a
    ''' slot with status above 1 unless force is True.
    ''' </summary>
    Public Sub clearRecMem(Optional ByVal force As Boolean = False, Optional ByVal ID As Integer = 1)
        If ID > 50 Or ID < 1 Then showInfo("We use only first 50 slots.", 0, 5000) : Exit Sub
        If (Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr) > 1) And Not force Then showInfo("Cannot clear current slot because it's used by another vehicle.", 0, 5000) : Exit Sub
        'cleaning 3 memory addresses to remove the meomry ispace
        Functions.SetInt(ID * 16 + &H4, Functions.getBase2 + PoolPtr, 0)
        Functions.SetInt(ID * 16 + &H8, Functions.getBase2 + PoolPtr, 0)
        Functions.SetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr, 0)
        Game.LocalPlayer.Character.Task.ClearAll()
        loadedRecAddresses.Clear()
    End Sub

    ' this function allows to search for two kind of extension in file scan
    Public Function GetFiles(path As String, searchPattern As String) As String()
        ' Patterns are separated by "|". Distinct removes files matched by more than one pattern,
        ' and the result is sorted by full path.
        ' Paths come back with backslashes only, since scanFolderOnce cuts names at the last one.
        Dim Expressions = searchPattern.Split("|"c)
        Dim Files As New List(Of String)
        For Each Expression In Expressions
            ' Directory.GetFiles with a pattern searches only the folder itself, not its
            ' subfolders.
            Files.AddRange(Directory.GetFiles(path, Expression).Select(Function(f) f.Replace("/", "\")))
        Next
        Dim FileList = Files.Distinct().ToList
        FileList.Sort()
        Return FileList.ToArray
    End Function

    ''' <summary>
    ''' Lists the .rrr files in bot 0's recordings folder whose names match
    ''' GTAMenu.FILES_SCAN_SEARCH_STRING. The bare file names go into both
    ''' GTAMenu.FILES_SCANNED_FOR_LOADING and ExtraMenu.MENU_ITEM_FULL.
    ''' </summary>
    Public Sub scanFolderOnce()
        If Not Directory.Exists(Game.InstallFolder + "\scripts\" + InterCom.BOTS(0).PATH_DIR) Then
            GTA.Game.Console.Print("ERROR: recordings folder does not exist")
            Exit Sub
        End If
        Dim path As String = GTA.Game.InstallFolder + "\scripts\" + InterCom.BOTS(0).PATH_DIR
        ' With a search string of race the patterns are race.rrr, *race.rrr and *race*.rrr. The
        ' last one already covers the others, and GetFiles drops the repeats.
        Dim fnames() As String = GetFiles(path, GTAMenu.FILES_SCAN_SEARCH_STRING & ".rrr|*" & GTAMenu.FILES_SCAN_SEARCH_STRING & ".rrr|*" & GTAMenu.FILES_SCAN_SEARCH_STRING & "*.rrr")
        ReDim GTAMenu.FILES_SCANNED_FOR_LOADING(1)
        ' New String(100) has 101 entries, indexes 0 to 100, so at most 101 names are kept.
        ' Entries past the last file stay Nothing, while MENU_ITEM_FULL holds only the names
        ' found.
        GTAMenu.FILES_SCANNED_FOR_LOADING = New String(100) {}
        Dim fLst As New List(Of String)
        For i = 0 To fnames.Length - 1
            If i < GTAMenu.FILES_SCANNED_FOR_LOADING.Length Then
                ' Takes the name after the last backslash: for ...\scripts\rec\carrec007.rrr this
                ' is carrec007.rrr.
                GTA.Game.Console.Print(fnames(i).Substring(fnames(i).LastIndexOf("\") + 1, fnames(i).Length - fnames(i).LastIndexOf("\") - 1))
                GTAMenu.FILES_SCANNED_FOR_LOADING(i) = fnames(i).Substring(fnames(i).LastIndexOf("\") + 1, fnames(i).Length - fnames(i).LastIndexOf("\") - 1)
                fLst.Add(fnames(i).Substring(fnames(i).LastIndexOf("\") + 1, fnames(i).Length - fnames(i).LastIndexOf("\") - 1))
            Else
                Exit For
            End If
        Next
        ExtraMenu.MENU_ITEM_FULL = fLst.ToArray
    End Sub
    ''' <summary>
    ''' Rebuilds RRRBot.POLE_POSITIONS with one offset for each driver index from 0 to
    ''' InterCom.MAX_DRIVERS, which is MAX_DRIVERS + 1 entries. Columns are spaced by
    ''' RRRBot.CELL_SIZEX. Rows are spaced by RRRBot.CELL_SIZEY, or by three times fromModel's Y
    ''' dimension when a model is given.
    ''' </summary>
    Public Sub addPolePositions(Optional ByVal fSizeX As Single = 8, Optional ByVal fSizeY As Single = 5, Optional ByVal fromModel As Model = Nothing)
        RRRBot.POLE_POSITIONS.Clear()
        Dim cnt2, cnt As Integer

        cnt2 = Math.Round(InterCom.MAX_DRIVERS / 3)
        cnt = 0
        Dim psc As Integer = -1
        Dim cY As Single = RRRBot.CELL_SIZEY
        Dim cX As Single = RRRBot.CELL_SIZEX
        If fromModel <> "" Then
            cY = fromModel.GetDimensions.Y * 3
        End If
        For i = 0 To InterCom.MAX_DRIVERS
            ' In style 2, psc flips between 0 and -1 and every entry starts a new row, giving (0,
            ' cY), (-cX, 2cY), (0, 3cY) and so on.
            If pPosStyle = 2 Then
                If psc = 0 Then psc = -1 : cnt = cnt + 1 Else psc = psc + 1 : cnt = cnt + 1
                RRRBot.POLE_POSITIONS.Add(New Vector3(psc * cX, cnt * cY, 0))
            Else
                ' Any other style builds rows of three at psc -1, 0 and 1, so entries 0 to 3 are
                ' (-cX, 0), (0, 0), (cX, 0) and (-cX, cY).
                If (psc = 2) Then psc = -1 : cnt = cnt + 1
                RRRBot.POLE_POSITIONS.Add(New Vector3(psc * cX, cnt * cY, 0))
                psc = psc + 1
            End If
        Next

    End Sub

    ''' <summary>
    ''' Empties every per-driver list and refills each with MAX_DRIVERS + 1 defaults. This keeps all
    ''' the lists the same length and indexable by driver number from 0 to InterCom.MAX_DRIVERS;
    ''' loadRRRFromFile and clearAllData both rely on it.
    ''' </summary>
    Public Sub loadDriverSlots()
        'clear vars from other loadings
        is_Mixed_Rec = 0
        RRR_DANGEROUS_CURVES.Clear()
        RRR_ULTRA_DANGEROUS_CURVES.Clear()
        BOT_TIMER.Clear()
        BOT_STATE.Clear()
        BOT_CURRENT_PT.Clear()
        BOT_RRR_ID.Clear()
        BOT_SHOULD_RLD.Clear()
        BOT_MAX_SPEED.Clear()
        RRRBot.BOT_CURRENT_POS.Clear()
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
        INIFile.BOT_CAR_COLORS.Clear()
        INIFile.BOT_PED_COMPONENTS.Clear()
        INIFile.BOT_PED_TEXTURES.Clear()
        INIFile.BOT_MULTIPLIERS.Clear()
        BOT_CURRENT_THOUGHTS.Clear()
        'end clear vars

        For i As Integer = 0 To InterCom.MAX_DRIVERS
            ' Each driver starts with state 1, recording id 1, speed and multiplier factors of 1,
            ' zero vectors, an empty name and the IG_JACOB model hash.
            BOT_TIMER.Add(0)
            BOT_STATE.Add(1)
            BOT_CURRENT_PT.Add(0)
            BOT_RRR_ID.Add(1)
            BOT_SHOULD_RLD.Add(0)
            BOT_MAX_SPEED.Add(1)
            RRRBot.BOT_CURRENT_POS.Add(New Vector3(0, 0, 0))
            SHOULD_SKIP.Add(0)
            SCORE_LIST.Add(0)
            LAP_START_STATE.Add(RRRBot.START_STATE.NONE)
            LAP_START_TIME.Add(0)
            BOT_CHECKPOINT_PT.Add(0)
            BOT_CURRENT_DNGR_ZONE.Add(0)
            BOT_CURRENT_THOUGHTS.Add(New RRRBot.BotMind(RRRBot.BotThoughts.NotInitialized, ""))
            BOT_NAMES.Add("")
            BOT_MODELS.Add(Game.GenerateHash("IG_JACOB"))
            CAM_OFFSETS.Add(New Vector3(0, 0, 0))
            INIFile.BOT_CAR_COLORS.Add(New Vector4(0, 0, 0, 0))
            INIFile.BOT_PED_COMPONENTS.Add("")
            INIFile.BOT_PED_TEXTURES.Add(1)
            CAM_OFFSETS_2.Add(New Vector3(0, 0, 0))
            INIFile.BOT_MULTIPLIERS.Add(1)
        Next
    End Sub

    ''' <summary>
    ''' Full reset of the replay. It deletes every ped but the player and every vehicle but the
    ''' player's current one, with no exception for mission-required entities, and stops playback on
    ''' the recorded cars. It then clears scores, the loaded record, markers and the named marker
    ''' objects, rebuilds the driver lists and calls RRRBot.addRRR(1).
    ''' </summary>
    Public Sub clearAllData()
        'release loaded file
        PLAYERS_POS = 0
        reloadList.Clear()
        CAM_PATH_POSITIONS.Clear()
        CURRENT_BOT = 0
        InterCom.BOTS(0).Release()
        Dim ped_pool As Ped()
        ped_pool = World.GetAllPeds
        For Each p As Ped In ped_pool
            If (p <> Game.LocalPlayer.Character And Game.Exists(p)) Then
                p.Delete()
            End If
        Next
        Dim c As Integer
        ' clear all recorded vehicles
        For Each v As Vehicle In RRRBot.REC_CAR2
            c = Native.Function.Call(Of Integer)("GET_CURRENT_PLAYBACK_NUMBER_FOR_CAR", v)
            If c > 0 Then
                If (Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", v, c)) Then
                    ' Yes: stop playback
                    Native.Function.Call("STOP_PLAYBACK_RECORDED_CAR", v)
                End If
            End If
            If Game.Exists(v) Then v.Delete()
        Next
        RRRBot.REC_CAR2.Clear()
        Dim vehicle_pool As Vehicle()
        vehicle_pool = World.GetAllVehicles

        ' This pass catches vehicles outside REC_CAR2, including mission-required ones that
        ' clearAll would keep.
        For Each Vehicle As Vehicle In vehicle_pool
            If Vehicle <> Game.LocalPlayer.Character.CurrentVehicle And Game.Exists(Vehicle) Then
                Vehicle.Delete()
            End If

        Next

        is_Mixed_Rec = 0
        'clear global var
        RRR_DANGEROUS_CURVES.Clear()
        RRR_ULTRA_DANGEROUS_CURVES.Clear()
        BOT_TIMER.Clear()
        BOT_STATE.Clear()
        BOT_CURRENT_PT.Clear()
        BOT_RRR_ID.Clear()
        BOT_SHOULD_RLD.Clear()
        BOT_MAX_SPEED.Clear()
        RRRBot.BOT_CURRENT_POS.Clear()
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
        INIFile.BOT_CAR_COLORS.Clear()
        INIFile.BOT_PED_COMPONENTS.Clear()
        INIFile.BOT_PED_TEXTURES.Clear()
        INIFile.BOT_MULTIPLIERS.Clear()
        BOT_CURRENT_THOUGHTS.Clear()
        R3_Scores.GlobalScore.clear()

        record.Clear()
        RRRBot.clear()
        For i = 0 To MARKERS.Count - 1
        Next
        MARKERS.Clear()
        ' Objects are matched by the hashes of five model names, and all other world objects are
        ' left alone.
        For Each o As GTA.Object In World.GetAllObjects
            If (o.Model.Hash = Game.GenerateHash("MARKER") Or _
                o.Model.Hash = Game.GenerateHash("MYTAG_B") Or _
                 o.Model.Hash = Game.GenerateHash("MYTAG_D") Or _
                 o.Model.Hash = Game.GenerateHash("MARKER2") Or _
                 o.Model.Hash = Game.GenerateHash("MYTAG_A")) Then
                If Game.Exists(o) Then o.Delete()
            End If
        Next
        ' The lists cleared above are refilled here, so after this call they hold default entries
        ' rather than none.
        loadDriverSlots()
        RRRBot.addRRR(1)

    End Sub

    ''' <summary>
    ''' Loads recording file ID into CarrecInOut.record and converts each point, in order, to a
    ''' VehicleRecordingEx. It then points slot RRR_SLOT, not slot ID, at the converted array, with
    ''' 32 bytes per point and status 1. Nothing happens when the file yields no points.
    ''' </summary>
    Public Sub getNewRRRSlotAddress(ByVal ID As Integer)

        Dim RRR_RECORD, RRR_SIZE As Integer

        RRR_SIZE = loadRRR(ID)
        If record.Count = 0 Then Exit Sub

        Dim Idx As Integer

        ' For Compatibility reasons
        ' Copying values from one array to the other
        ' This is basically a format conversion

        Dim VR(record.Count - 1) As VehicleRecordingEx

        Idx = 0

        For Each C In record
            Dim VREx As New VehicleRecordingEx

            VREx.brake = C.BreakPedalPower
            VREx.handbreak = C.Handbrake
            VREx.gaspedal = C.GasPedalPower
            VREx.topx = C.XYZTopX
            VREx.topy = C.XYZTopY
            VREx.topz = C.XYZTopZ
            VREx.rightx = C.XYZRightX
            VREx.time = C.Time
            VREx.righty = C.XYZRightY
            VREx.rightz = C.XYZRightZ
            VREx.steer = C.SteeringAngle
            VREx.posx = C.PositionX
            VREx.posy = C.PositionY
            VREx.posz = C.PositionZ

            VR(Idx) = VREx

            Idx = Idx + 1
        Next
        ' The address is also kept in loadedRecAddresses, which clearRecMem empties.
        Dim ptr As Integer = MemBiter.Functions.getAddressofRecording(VR)
        loadedRecAddresses.Add(ptr)
        GTA.Game.Console.Print("Addrs: " & MemBiter.Functions.getAddressofRecording(VR))
        Functions.SetInt(RRR_SLOT * 16 + &H4, Functions.getBase2 + PoolPtr, MemBiter.Functions.getAddressofRecording(VR))
        Functions.SetInt(RRR_SLOT * 16 + &H8, Functions.getBase2 + PoolPtr, (VR.Length) * 32)
        Functions.SetInt(RRR_SLOT * 16 + &HC, Functions.getBase2 + PoolPtr, 1)

    End Sub

    ''' <summary>
    ''' Reads the integer at offset 0 of point Pt, the point's time; for Pt 3 that is byte 96 of the
    ''' slot's data. Returns 0 when the status is outside 1 to 249 or the pointer is 0. Pt is not
    ''' checked against getTotalRecCount, so callers keep it below the count.
    ''' </summary>
    Public Function readTimeFromMemory(ByVal ID As Integer, ByVal Pt As Integer) As Integer

        Dim status As Integer
        Dim result As Integer = 0
        status = Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr)
        If (status >= 1 And status < 250) Then
            Dim currentPtr As Integer = Functions.GetInt(ID * 16 + &H4, Functions.getBase2 + PoolPtr)
            If currentPtr = 0 Then Return 0

            result = Functions.GetInt(32 * Pt + 0, currentPtr)
            Return result
        End If
        Return result
    End Function

    ' Reads position from RAM for replaying another car
    Public Function readPosFromMemory(ByVal ID As Integer, ByVal Pt As Integer) As Vector3

        Dim result As New Vector3(0, 0, 0)

        If Pt < 0 Or ID < 1 Then
            GTA.Game.Console.Print("Ooops. This shouldn't happen. RRR: " & ID & " @ point " & Pt)
            Return result
        End If

        Dim status As Integer
        status = Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr)
        If (status >= 1 And status < 250) Then
            Dim currentPtr As Integer = Functions.GetInt(ID * 16 + &H4, Functions.getBase2 + PoolPtr)
            If currentPtr = 0 Then
                GTA.Game.Console.Print("Ooops. This shouldn't happen. RRR: " & ID & " @ point " & Pt)
                Return result
            End If
            Dim posX, posY, posZ As Single
            posX = Functions.GetFloat(32 * Pt + &H14, currentPtr)
            posY = Functions.GetFloat(32 * Pt + &H18, currentPtr)
            posZ = Functions.GetFloat(32 * Pt + &H1C, currentPtr)
            result.X = posX
            result.Y = posY
            result.Z = posZ
        Else
            GTA.Game.Console.Print("Ooops. This shouldn't happen. RRR: " & ID & " @ point " & Pt)
            Return result

        End If
        Return result

    End Function

    ''' <summary>
    ''' Reads three signed bytes at offsets 0xA to 0xC and divides each by 127, so 127 maps to 1.0,
    ''' -64 to about -0.504 and -128 to about -1.008. Invalid input or an inactive slot returns a
    ''' zero vector without a message.
    ''' </summary>
    Public Function readRotRightFromMemory(ByVal ID As Integer, ByVal Pt As Integer) As Vector3

        Dim result As New Vector3(0, 0, 0)
        If Pt < 0 Or ID < 1 Then
            Return result
        End If
        Dim status As Integer
        status = Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr)
        If (status >= 1 And status < 250) Then
            Dim currentPtr As Integer = Functions.GetInt(ID * 16 + &H4, Functions.getBase2 + PoolPtr)
            If currentPtr = 0 Then Return result
            Dim posX, posY, posZ As Single
            posX = Functions.GetSChar(32 * Pt + &HA, currentPtr) / 127
            posY = Functions.GetSChar(32 * Pt + &HB, currentPtr) / 127
            posZ = Functions.GetSChar(32 * Pt + &HC, currentPtr) / 127
            result.X = posX
            result.Y = posY
            result.Z = posZ
        End If
        Return result

    End Function
    ''' <summary>
    ''' Decodes the same way as readRotRightFromMemory, from the signed bytes at offsets 0xD to 0xF.
    ''' </summary>
    Public Function readRotTopFromMemory(ByVal ID As Integer, ByVal Pt As Integer) As Vector3

        Dim result As New Vector3(0, 0, 0)
        If Pt < 0 Or ID < 1 Then
            Return result
        End If
        Dim status As Integer
        status = Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr)
        If (status >= 1 And status < 250) Then
            Dim currentPtr As Integer = Functions.GetInt(ID * 16 + &H4, Functions.getBase2 + PoolPtr)
            If currentPtr = 0 Then Return result
            Dim posX, posY, posZ As Single
            posX = Functions.GetSChar(32 * Pt + &HD, currentPtr) / 127
            posY = Functions.GetSChar(32 * Pt + &HE, currentPtr) / 127
            posZ = Functions.GetSChar(32 * Pt + &HF, currentPtr) / 127
            result.X = posX
            result.Y = posY
            result.Z = posZ
        End If
        Return result

    End Function

    ''' <summary>
    ''' Returns 1 when either byte at offset 0x12 or 0x13 of point Pt is nonzero and 0 otherwise, so
    ''' the result is a flag, not a pedal amount. Unlike the position readers, it does not
    ''' range-check ID and Pt.
    ''' </summary>
    Public Function readBreakFromMemory(ByVal ID As Integer, ByVal Pt As Integer) As Single

        Dim breaked As Single = 0
        Dim status As Integer
        status = Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr)
        If (status >= 1 And status < 250) Then
            Dim currentPtr As Integer = Functions.GetInt(ID * 16 + &H4, Functions.getBase2 + PoolPtr)
            If currentPtr = 0 Then Return 0
            Dim bP, bP2 As Byte
            bP = Functions.GetByte(32 * Pt + &H12, currentPtr)
            bP2 = Functions.GetByte(32 * Pt + &H13, currentPtr)
            If bP > 0 Or bP2 > 0 Then breaked = 1
        End If
        Return breaked

    End Function

    ''' <summary>
    ''' Divides the slot's byte size by 32, the size of one point, so a size of 3200 gives 100
    ''' points. Returns 0 when the status is outside 1 to 249.
    ''' </summary>
    Public Function getTotalRecCount(ByVal ID As Integer) As Integer

        Dim status As Integer
        status = Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr)
        If (status >= 1 And status < 250) Then
            Return Math.Round(Functions.GetInt(ID * 16 + &H8, Functions.getBase2 + PoolPtr) / 32)
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the raw status word with no range check; loads write 1 and clearRecMem writes 0.
    ''' </summary>
    Public Function getRecStatus(ByVal ID As Integer) As Integer
        Dim status As Integer
        status = Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr)
        Return status
    End Function
    ''' <summary>
    ''' Skips the native call when the vehicle no longer exists.
    ''' </summary>
    Public Sub setPlaybackSpeed(ByVal v As Vehicle, ByVal speed As Single)
        If Not Game.Exists(v) Then Exit Sub
        Native.Function.Call("SET_PLAYBACK_SPEED", v, speed)
    End Sub
    ''' <summary>
    ''' Sums the straight-line distances between consecutive points, in the recording's position
    ''' units. Only slots with status 1 to 99 are measured, and all others give 0.
    ''' </summary>
    Public Function getTotalDistance(ByVal ID As Integer) As Single

        Dim status As Integer

        status = Functions.GetInt(ID * 16 + &HC, Functions.getBase2 + PoolPtr)
        Dim distance As Single = 0
        If (status >= 1 And status < 100) Then
            Dim TOT_COUNT As Integer = getTotalRecCount(ID)
            Dim prevPos As New Vector3(0, 0, 0)
            For i = 0 To TOT_COUNT - 1
                Dim currentPtr As Integer = Functions.GetInt(ID * 16 + &H4, Functions.getBase2 + PoolPtr)
                If currentPtr = 0 Then Continue For
                Dim newPos As Vector3 = readPosFromMemory(ID, i)
                Dim distTemp As Single = newPos.DistanceTo(prevPos)

                ' prevPos starts at the origin, so the first point adds nothing: with points
                ' (0,0,0), (3,4,0) and (3,4,12) the total is 5 + 12 = 17.
                If i > 0 Then distance += distTemp
                prevPos = newPos
            Next
        End If
        Return distance
    End Function

End Module
