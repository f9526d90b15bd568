' Runs an in-game extra menu and a memory editor that reads and writes fields of game structures
' (timecycle table entries or vehicle handling data) laid out by a .dat file. drawExtraMenu
' dispatches clicks. loadStruct parses a layout into the parallel STRUCT_LIST, STRUCT_LIST_TYPES
' and STRUCT_LIST_NAMES lists, and drawTimecycMenu then edits those fields each frame at the base
' address from getStruct(SELECTED_STRUCT_EDIT). Modifier names come from the game's
' timecyclemodifiers files, which are hashed so that entries in a table of 188-byte records can be
' named, listed by unsafeTimecycLookup and picked in drawTimecycSelector. All state is
' module-level. GTA_MENU_ITEM and MENU_OFFSET form an eight-row scrolling window over
' MENU_ITEM_FULL, and SELECTED_TIMECYC_ID is a byte offset into the table.
Imports GTA
Imports GTA.Native
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports IVMB_Replay.DrawHUD
Imports MemBiter.Functions

Module ExtraMenu
    ''' <summary>
    ''' Field types, indexed the same as STRUCT_LIST and STRUCT_LIST_NAMES; all three lists are
    ''' filled together by loadStruct.
    ''' </summary>
    Public STRUCT_LIST_TYPES As New List(Of TimecycDataTypes)
    ''' <summary>
    ''' Byte offset of each field from the structure base returned by getStruct.
    ''' </summary>
    Public STRUCT_LIST As New List(Of Integer)
    Public REAL_STRUCT_POINTER As Integer = 0
    Public MENU_NAME As String = "Main Menu"
    Public STRUCT_NAME2 As String = ""
    ''' <summary>
    ''' Byte offset of the selected entry from the table start, always set as an entry index times
    ''' 188 (entry 2 gives 376); getStruct(0) adds it to the table address.
    ''' </summary>
    Public SELECTED_TIMECYC_ID As Integer = 0
    Public STRUCT_LIST_NAMES As New List(Of String)
    ''' <summary>
    ''' NAMES_LIST and HASHES_LIST are parallel, so the index of a hash in HASHES_LIST gives its
    ''' name in NAMES_LIST.
    ''' </summary>
    Public NAMES_LIST As New List(Of String)
    Public HASHES_LIST As New List(Of UInt32)
    ''' <summary>
    ''' Replaced by loadStruct only for the two episode and version pairs it checks; otherwise it
    ''' keeps its last value.
    ''' </summary>
    Public StructAddress As Integer = getBase2() + 14591776  ' default address


    Dim vehicleName As String = ""

    ''' <summary>
    ''' ID handed to getStruct: 0 edits the selected timecycle entry, 2 edits the handling data of a
    ''' vehicle.
    ''' </summary>
    Public SELECTED_STRUCT_EDIT As Integer = 0

    ''' <summary>
    ''' Index in MENU_ITEM_FULL of the first visible row, so visible row c shows
    ''' MENU_ITEM_FULL(MENU_OFFSET + c).
    ''' </summary>
    Public MENU_OFFSET As Integer = 0
    Public MENU_ITEM_FULL(64) As String

    ''' <summary>
    ''' Both fields share offset 0, so a hash written as Int32 can be read back as UInt32 with the
    ''' same bits and no overflow check; -1 reads as 4294967295.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> Public Structure HashContainer
        <FieldOffset(0)> Public Int32 As Int32
        <FieldOffset(0)> Public UInt32 As UInt32
    End Structure

    ''' <summary>
    ''' Values of the second column of each field line in a layout .dat file.
    ''' </summary>
    Public Enum TimecycDataTypes As Integer
        Int = 0
        Byt = 1
        Flt = 2
    End Enum

    ''' <summary>
    ''' Runs every frame. The ismouseDOwn latch makes a held left button act only once, on the first
    ''' frame of the press. While the button is up, the wheel moves the highlight within 0 to
    ''' MENU_CURRENT_TOTAL_ITEMS - 1.
    ''' </summary>
    Public Sub drawExtraMenu()

        If Game.Mouse.isButtonDown(MouseButtons.Left) Then        ' handle mouse presses
            If ismouseDOwn = False Then
                If GTA_MENU_ITEM = 0 Then            ' handling
                    loadStruct("handling")
                    SELECTED_STRUCT_EDIT = 2
                    gotoMenu(MENU_GROUP_NAMES.TimecycleEditor, False)
                ElseIf GTA_MENU_ITEM = 1 Then
                    gotoMenu(MENU_GROUP_NAMES.ScoresMenu, False)
                ElseIf GTA_MENU_ITEM = 2 Then
                    gotoMenu(MENU_GROUP_NAMES.Thoughts, False)
                ElseIf GTA_MENU_ITEM = 3 Then
                    ' Fills MENU_ITEM_FULL with modifier names before the selector opens, because
                    ' drawTimecycSelector only pages through that array.
                    unsafeTimecycLookup()
                    gotoMenu(MENU_GROUP_NAMES.Timecycle, False)
                ElseIf GTA_MENU_ITEM = 4 Then
                    SELECTED_STRUCT_EDIT = 0
                    loadStruct("timecyc")
                    gotoMenu(MENU_GROUP_NAMES.TimecycleEditor, False)
                ElseIf GTA_MENU_ITEM = 5 Then
                    currentTex = 0
                    isCreating = True

                    createProjTex()
                End If


                ' Shown after any click, whichever row was chosen.
                DrawHUD.showInfo("Selected slot " & RRR_SLOT, False, 5000)
                ismouseDOwn = True
            End If
        Else
            If getMouseWheel() < 0 And isWheel = False Then
                If GTA_MENU_ITEM - 1 >= 0 Then GTA_MENU_ITEM -= 1
                MENU_SLOT_INJECTING = True
            ElseIf getMouseWheel() > 0 And isWheel = False Then
                If GTA_MENU_ITEM + 1 < MENU_CURRENT_TOTAL_ITEMS Then GTA_MENU_ITEM += 1
                MENU_SLOT_INJECTING = True
            End If
            ismouseDOwn = False
            isWheel = False
        End If

        ' Labels are written again on every call, so they replace whatever the previous menu left
        ' in the first six slots.
        MENU_ITEMS(0) = "Handling editor"
        MENU_ITEMS(1) = "View high scores"
        MENU_ITEMS(2) = "Show AI thoughts"
        MENU_ITEMS(3) = "Set timecycle"
        MENU_ITEMS(4) = "Edit timecycle"
        MENU_ITEMS(5) = "Exprimental path"
    End Sub
    Public Sub loadStruct(file As String)
        ' Loaded first so that drawTimecycMenu can turn the entry hash into a name.
        loadTimecycModifierNames()
        Dim a As Integer = 0
        ' If the file is missing, the lists keep their previous contents and a stays 0, so the
        ' address is worked out for entry 0.
        If IO.File.Exists(Game.InstallFolder & "\scripts\mbreplay\data\" & file & ".dat") Then
            STRUCT_LIST.Clear()
            STRUCT_LIST_TYPES.Clear()
            STRUCT_LIST_NAMES.Clear()

            Dim timecycleLines() As String = IO.File.ReadAllLines(Game.InstallFolder & "\scripts\mbreplay\data\" & file & ".dat")

            If timecycleLines.Length > 0 Then
                Dim ENTRIES As Integer = 0
                Dim Menulist As New List(Of String)

                For Each dLine As String In timecycleLines

                    Dim splitter() As String = dLine.Split(",")

                    If splitter.Length = 3 Then
                        If IsNumeric(splitter(0)) And IsNumeric(splitter(1)) Then

                            If ENTRIES = 0 Then
                                ENTRIES = 1
                                ReDim MENU_ITEM_FULL(Integer.Parse(splitter(1)) - 1)
                                Game.Console.Print("Reddiming " & splitter(1))
                                a = Integer.Parse(splitter(0))
                                STRUCT_NAME2 = splitter(2)
                            Else
                                STRUCT_LIST.Add(Integer.Parse(splitter(0)))
                                STRUCT_LIST_TYPES.Add(Integer.Parse(splitter(1)))
                                STRUCT_LIST_NAMES.Add(splitter(2))
                                Menulist.Add(splitter(2))
                            End If

                        End If

                    End If
                Next

                MENU_ITEM_FULL = Menulist.ToArray()
            End If

        End If

        ' The index a from the header selects the record: each one is 188 bytes, so index 3 lies
        ' 564 bytes past the table start.
        If Game.CurrentEpisode = GameEpisode.TBOGT And Game.Version = GameVersion.v1_1_2_0 Then
            StructAddress = getBase2() + 16463856 + (a * 188)
        ElseIf Game.CurrentEpisode = GameEpisode.GTAIV And Game.Version = GameVersion.v1_0_6_0 Then
            StructAddress = getBase2() + 14591776 + (a * 188)
        End If

        REAL_STRUCT_POINTER = StructAddress

        Game.Console.Print("L:oaded")
    End Sub
    ''' <summary>
    ''' Reads timecyclemodifiers.dat and then timecyclemodifiers1.dat through
    ''' timecyclemodifiers4.dat, skipping any that do not exist. The first space-separated token of
    ''' each line is taken as a name and stored with its unsigned hash. When a name appears twice,
    ''' IndexOf finds the first copy.
    ''' </summary>
    Public Sub loadTimecycModifierNames()
        NAMES_LIST.Clear()
        HASHES_LIST.Clear()
        For i = 0 To 4 Step 1
            Dim c As String = ""
            If i > 0 Then
                c = CStr(i)
            End If


            If IO.File.Exists(Game.InstallFolder & "\pc\data\timecyclemodifiers" & c & ".dat") Then
                Dim timecycleLines() As String = IO.File.ReadAllLines(Game.InstallFolder & "\pc\data\timecyclemodifiers" & c & ".dat")
                Dim a As HashContainer
                For Each dLine As String In timecycleLines
                    a = Nothing

                    Dim splitter() As String = dLine.Split(" ")

                    ' A line that contains "//" anywhere is dropped whole, not only the part after
                    ' it.
                    If splitter.Length > 0 And dLine.Contains("//") = False And dLine <> "" Then
                        NAMES_LIST.Add(Trim(splitter(0)))
                        a.Int32 = Game.GenerateHash(Trim(splitter(0)))
                        HASHES_LIST.Add(a.UInt32)
                    End If

                Next
            End If
        Next

    End Sub
    ''' <summary>
    ''' Adds a name only for entries whose hash is found in HASHES_LIST, so an unknown hash leaves
    ''' no row. The list's row numbers can therefore differ from table positions, which is why
    ''' drawTimecycSelector finds an entry by hash rather than by row.
    ''' </summary>
    Public Sub unsafeTimecycLookup()

        Dim l As Integer = 0
        Dim values As New List(Of String)

        For l = 0 To 250 Step 1


            ' Each 188-byte entry starts with its name hash. The scan starts at the table's first
            ' entry (getStruct(0) less SELECTED_TIMECYC_ID), so rows match entries whatever was
            ' selected, and ends at the first zero hash or after 251 entries.
            Dim a As Integer = GetInt(l * 188, getStruct(0) - SELECTED_TIMECYC_ID)
            Dim b As HashContainer = Nothing
            b.Int32 = a


            If a = 0 Then
                Exit For
            Else
                If HASHES_LIST.Contains(b.UInt32) = True Then
                    values.Add(NAMES_LIST(HASHES_LIST.IndexOf(b.UInt32)))
                End If
            End If
        Next

        ' The result holds only matched names, in table order.
        ReDim MENU_ITEM_FULL(values.Count)
        MENU_ITEM_FULL = values.ToArray

        Game.Console.Print("Timecycle memory scan complete.")
        ' l is the loop index at exit: the position of the first zero-hash entry, or 251 when none
        ' was found.
        Game.Console.Print("Total found: " & l)

    End Sub
    ''' <summary>
    ''' Returns the base address of the structure to read or edit, or 0 when there is none. ID 0
    ''' gives the timecycle table plus SELECTED_TIMECYC_ID, for three episode and version pairs
    ''' only. ID 1 gives a vehicle's MemoryAddress and needs WEB_CAM to exist. ID 2 gives the
    ''' handling address through CHandlingData.
    ''' </summary>
    Public Function getStruct(ID As Integer) As Integer
        If ID = 0 Then

            If Game.CurrentEpisode = GameEpisode.TBOGT And Game.Version = GameVersion.v1_1_2_0 Then
                Return getBase2() + 16463856 + SELECTED_TIMECYC_ID
            ElseIf Game.CurrentEpisode = GameEpisode.GTAIV And Game.Version = GameVersion.v1_0_6_0 Then
                Return getBase2() + 14591776 + SELECTED_TIMECYC_ID
            ElseIf Game.CurrentEpisode = GameEpisode.GTAIV And Game.Version = GameVersion.v1_0_7_0 Then
                Return getBase2() + 14595840 + SELECTED_TIMECYC_ID
            End If

        ElseIf ID = 1 Then
            ' With IS_GAME_HACKED_CAM set, the player's own vehicle is used; otherwise the
            ' recorded car at CURRENT_BOT is used.
            If Game.Exists(WEB_CAM) = True Then
                If IS_GAME_HACKED_CAM = True Then
                    If Game.LocalPlayer.Character.isSittingInVehicle() Then
                        Dim playerVehicle As GTA.base.iAddressableObject = Game.LocalPlayer.Character.CurrentVehicle
                        Return playerVehicle.MemoryAddress
                    End If
                Else
                    If REC_CAR2.Count > CURRENT_BOT Then
                        Dim botVehicle As GTA.base.iAddressableObject = REC_CAR2(CURRENT_BOT)
                        Return botVehicle.MemoryAddress
                    End If
                End If
            End If
        ElseIf ID = 2 Then

            If IS_GAME_HACKED_CAM Then

                If Game.LocalPlayer.Character.isSittingInVehicle Then

                    ' vehicleName is set as a side effect; drawTimecycMenu uses it as the title when
                    ' editing handling.
                    vehicleName = CHandlingData.getVehicleName(Game.LocalPlayer.Character.CurrentVehicle)

                    Return CHandlingData.getVehicleHandlingAddress(Game.LocalPlayer.Character.CurrentVehicle)
                End If

            Else

                ' When the camera is not hacked, the recorded bot car is preferred and the
                ' player's vehicle is only the fallback.
                If REC_CAR2.Count > CURRENT_BOT And CURRENT_BOT >= 0 Then
                    vehicleName = CHandlingData.getVehicleName(REC_CAR2(CURRENT_BOT))
                    Return CHandlingData.getVehicleHandlingAddress(REC_CAR2(CURRENT_BOT))
                ElseIf Game.LocalPlayer.Character.isSittingInVehicle Then
                    vehicleName = CHandlingData.getVehicleName(Game.LocalPlayer.Character.CurrentVehicle)
                    Return CHandlingData.getVehicleHandlingAddress(Game.LocalPlayer.Character.CurrentVehicle)
                End If

            End If

        End If

        Return 0
    End Function

    ''' <summary>
    ''' Runs every frame as the field editor. Row GTA_MENU_ITEM + MENU_OFFSET picks the field. Its
    ''' value is read at structBase plus the field's offset and shown. With left Shift held, the
    ''' wheel writes the value plus or minus one step, floored at 0. Without Shift, the wheel
    ''' scrolls the rows instead.
    ''' </summary>
    Public Sub drawTimecycMenu()
        ' Fewer than five fields, such as before any loadStruct, draws nothing.
        If STRUCT_LIST.Count < 5 Then Exit Sub

        Dim incrementValue As Single = 0.1


        ' Floats step by 0.1, except the field at index 1, which steps by 100. Ints step by 1 and
        ' bytes by 10.
        If GTA_MENU_ITEM + MENU_OFFSET = 1 Then incrementValue = 100
        ' Pulls the window back so it ends at the last field: with 20 fields the offset becomes
        ' 13, showing fields 13 to 19.
        If GTA_MENU_ITEM + MENU_OFFSET >= STRUCT_LIST.Count Then
            MENU_OFFSET = STRUCT_LIST.Count - 7
        End If
        If MENU_OFFSET < 0 Then MENU_OFFSET = 0

        Dim value2 As String = ""

        Dim structBase = getStruct(SELECTED_STRUCT_EDIT)
        ' 0 means no entry to edit, e.g. no bot car and the player on foot.
        If structBase = 0 Then Exit Sub

        If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Flt Then
            value2 = MemBiter.Functions.GetFloat(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase)
        End If
        If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Int Then
            value2 = MemBiter.Functions.GetInt(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase)
        End If
        If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Byt Then
            value2 = MemBiter.Functions.GetByte(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase)
        End If

        ' The first four bytes of the structure are read as a name hash. If the name is known,
        ' PageDown applies that modifier and sets SELECTED_TIMECYC_ID from the name's position in
        ' the name files; position 3 gives 564.
        Dim entryHash As UInt32 = GetUnsignedInt(0, structBase)
        Dim actualName As String = ""
        Dim r = HASHES_LIST.IndexOf(entryHash)

        If r >= 0 Then
            actualName = NAMES_LIST(r)

            If Game.isKeyPressed(Keys.PageDown) Then
                GTA.Native.Function.Call("SET_TIMECYCLE_MODIFIER", actualName)

                SELECTED_TIMECYC_ID = (r) * 188
            End If
        End If

        MENU_NAME = actualName


        ' For handling, the title is the vehicleName that getStruct(2) set just before.
        If SELECTED_STRUCT_EDIT = 2 Then
            MENU_NAME = vehicleName
            actualName = vehicleName
        End If


        ' Negative values are shown as 0, but memory is not changed here.
        If CDbl(value2) < 0 Then
            value2 = 0
        End If


        ' Each branch reads memory again rather than using value2, so the step applies to the
        ' current value.
        If getMouseWheel() > 0 Then

            If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Flt Then
                Dim a As Single = MemBiter.Functions.GetFloat(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase) + incrementValue
                If a < 0 Then a = 0
                If Game.isKeyPressed(Keys.LShiftKey) Then
                    MemBiter.Functions.SetFloat(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase, a)
                End If
            End If

            If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Int Then
                Dim a As Integer = MemBiter.Functions.GetInt(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase) + 1
                If a < 0 Then a = 0
                If Game.isKeyPressed(Keys.LShiftKey) Then
                    MemBiter.Functions.SetInt(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase, a)
                End If
            End If

            If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Byt Then
                Dim a As Byte = MemBiter.Functions.GetByte(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase)

                ' a + 10 is computed as Integer, so a byte of 250 gives 260 and is capped at 255
                ' instead of overflowing.
                If a + 10 > 255 Then
                    a = 255
                Else
                    a = CByte(a + 10)
                End If

                If Game.isKeyPressed(Keys.LShiftKey) Then
                    MemBiter.Functions.SetByte(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase, a)
                End If
            End If

        ElseIf getMouseWheel() < 0 Then


            If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Flt Then
                Dim a As Single = MemBiter.Functions.GetFloat(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase) - incrementValue
                If a < 0 Then a = 0
                If Game.isKeyPressed(Keys.LShiftKey) Then
                    MemBiter.Functions.SetFloat(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase, a)
                End If
            End If

            If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Int Then
                Dim a As Integer = MemBiter.Functions.GetInt(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase) - 1
                If a < 0 Then a = 0
                If Game.isKeyPressed(Keys.LShiftKey) Then
                    MemBiter.Functions.SetInt(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase, a)
                End If
            End If

            If STRUCT_LIST_TYPES(GTA_MENU_ITEM + MENU_OFFSET) = TimecycDataTypes.Byt Then
                Dim a As Byte = MemBiter.Functions.GetByte(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase)
                ' A byte of 5 gives -5, which becomes 0.
                If a - 10 <= 0 Then
                    a = 0
                Else
                    a = CByte(a - 10)
                End If

                If Game.isKeyPressed(Keys.LShiftKey) Then
                    MemBiter.Functions.SetByte(STRUCT_LIST(GTA_MENU_ITEM + MENU_OFFSET), structBase, a)
                End If
            End If
        End If

        DrawHUD.showInfo(actualName & " > " & STRUCT_LIST_NAMES(GTA_MENU_ITEM + MENU_OFFSET) & " = " & value2, False, 5000)

        ' Scrolling happens only without Shift, so a single wheel step either edits the value or
        ' moves the row.
        If Game.isKeyPressed(Keys.LShiftKey) = False Then
            If getMouseWheel() < 0 And isWheel = False Then

                menuItemDown()

                MENU_SLOT_INJECTING = True

            ElseIf getMouseWheel() > 0 And isWheel = False Then
                menuItemUp()
                MENU_SLOT_INJECTING = True


            Else
                isWheel = False
            End If

            ismouseDOwn = False
        End If


        ' Copies up to eight names from the window into the visible slots; slots past the end of
        ' the array keep their old text.
        If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET Then MENU_ITEMS(0) = MENU_ITEM_FULL(MENU_OFFSET)
        If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET + 1 Then MENU_ITEMS(1) = MENU_ITEM_FULL(MENU_OFFSET + 1)
        If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET + 2 Then MENU_ITEMS(2) = MENU_ITEM_FULL(MENU_OFFSET + 2)
        If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET + 3 Then MENU_ITEMS(3) = MENU_ITEM_FULL(MENU_OFFSET + 3)
        If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET + 4 Then MENU_ITEMS(4) = MENU_ITEM_FULL(MENU_OFFSET + 4)
        If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET + 5 Then MENU_ITEMS(5) = MENU_ITEM_FULL(MENU_OFFSET + 5)
        If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET + 6 Then MENU_ITEMS(6) = MENU_ITEM_FULL(MENU_OFFSET + 6)
        If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET + 7 Then MENU_ITEMS(7) = MENU_ITEM_FULL(MENU_OFFSET + 7)

    End Sub
    ''' <summary>
    ''' Runs every frame as a list of modifier names. A click applies the highlighted name through
    ''' the native SET_TIMECYCLE_MODIFIER and records where that entry sits in the table; the wheel
    ''' scrolls. A second press within 500 on getTimerA's clock sets isDoubleClick.
    ''' </summary>
    Public Sub drawTimecycSelector()
        MENU_NAME = "TIMECYCLE SELECTOR"

        If GTA_MENU_ITEM + MENU_OFFSET >= Enumerable.Count(MENU_ITEM_FULL) Then
            ' Keeps the window within the list: with 30 names the offset can be at most 22.
            MENU_OFFSET = Enumerable.Count(MENU_ITEM_FULL) - 8
        End If
        If MENU_OFFSET < 0 Then MENU_OFFSET = 0


        isDoubleClick = False


        If Game.Mouse.isButtonDown(MouseButtons.Left) Then        ' handle mouse presses
            If ismouseDOwn = False Then
                If dblClickCheck > getTimerA() Then
                    isDoubleClick = True
                Else
                    isDoubleClick = False
                End If
                dblClickCheck = getTimerA() + 500
                ismouseDOwn = True
                DrawHUD.showInfo("Timecycle set to " & GTAMenu.MENU_ITEMS(GTAMenu.GTA_MENU_ITEM).Trim(), False, 5000)
                GTA.Native.Function.Call("SET_TIMECYCLE_MODIFIER", GTAMenu.MENU_ITEMS(GTAMenu.GTA_MENU_ITEM).Trim())

                ' Stored as a byte offset for getStruct(0): the table entry whose hash is the row's
                ' name, so entry 5 gives 5 * 188 = 940 whatever unnamed entries come before it.
                Dim rowHash As Integer = Game.GenerateHash(GTAMenu.MENU_ITEMS(GTAMenu.GTA_MENU_ITEM).Trim())
                ' Subtracting the current selection gets back to entry 0 of the table. If no entry
                ' among the first 251 matches, SELECTED_TIMECYC_ID is left unchanged.
                Dim tableStart As Integer = getStruct(0) - SELECTED_TIMECYC_ID
                For entry = 0 To 250
                    If GetInt(entry * 188, tableStart) = rowHash Then SELECTED_TIMECYC_ID = entry * 188 : Exit For
                Next

            End If
        Else
            GTAMenu.ismouseDOwn = False
        End If

        If getMouseWheel() < 0 And GTAMenu.isWheel = False Then

            menuItemDown()
            GTAMenu.MENU_SLOT_INJECTING = True
            DrawHUD.showInfo("Item " & CStr(GTAMenu.GTA_MENU_ITEM + MENU_OFFSET), False, 5000)

        ElseIf getMouseWheel() > 0 And GTAMenu.isWheel = False Then

            menuItemUp()
            GTAMenu.MENU_SLOT_INJECTING = True

            DrawHUD.showInfo("Item " & CStr(GTAMenu.GTA_MENU_ITEM + MENU_OFFSET), False, 5000)
        Else
            GTAMenu.isWheel = False
        End If


        For c = 0 To 7 Step 1
            If Enumerable.Count(MENU_ITEM_FULL) > MENU_OFFSET + c Then GTAMenu.MENU_ITEMS(c) = MENU_ITEM_FULL(MENU_OFFSET + c)
        Next

    End Sub
    ''' <summary>
    ''' Moves the highlight one item further down the list. On the eighth visible row the window
    ''' scrolls instead: with GTA_MENU_ITEM 7 and offset 0 over 20 items, the offset becomes 1 and
    ''' the highlight stays on row 7. Nothing moves at the last item.
    ''' </summary>
    Public Sub menuItemUp()
        If GTA_MENU_ITEM + 1 >= 8 Then
            Game.Console.Print(GTA_MENU_ITEM + MENU_OFFSET)
            Game.Console.Print(MENU_ITEM_FULL.Count() - 9)

            If GTA_MENU_ITEM + MENU_OFFSET >= MENU_ITEM_FULL.Count() - 1 Then Exit Sub
            MENU_OFFSET += 1
        End If

        If GTA_MENU_ITEM + 1 < 8 And GTA_MENU_ITEM + MENU_OFFSET < MENU_ITEM_FULL.Length() - 1 Then GTA_MENU_ITEM += 1

        Game.Console.Print(MENU_OFFSET)
    End Sub
    ''' <summary>
    ''' On the top row the window scrolls back while the offset is above 0; with GTA_MENU_ITEM 0 and
    ''' offset 3, the offset becomes 2 and the highlight stays on row 0. Otherwise the highlight
    ''' moves up one row.
    ''' </summary>
    Public Sub menuItemDown()
        If GTA_MENU_ITEM - 1 < 0 And MENU_OFFSET - 1 >= 0 Then MENU_OFFSET -= 1
        If GTA_MENU_ITEM - 1 >= 0 Then GTA_MENU_ITEM -= 1

        Game.Console.Print(MENU_OFFSET)
    End Sub
    ''' <summary>
    ''' Gets the hash as unsigned from the native GET_HASH_KEY, whereas the rest of this module
    ''' stores Game.GenerateHash results through HashContainer.
    ''' </summary>
    Public Function getHash(str As String) As UInt32
        Return GTA.Native.Function.Call(Of UInt32)("GET_HASH_KEY", str)
    End Function
End Module
