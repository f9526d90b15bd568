' Two per-frame menu handlers driven by mouse state. One loads the clicked recording file into the
' current slot and switches to the extended slots menu. The other runs the recording submenu:
' start or stop, set file and export. Both share the GTAMenu.ismouseDOwn flag, so a held left
' button acts only once per press. Both end by rewriting the eight MENU_ITEMS labels, with "##"
' marking an empty row.
Imports GTA
Imports System.IO

Module Files
    Public Sub showFiles()

        If Game.Mouse.isButtonDown(MouseButtons.Left) Then
            If Not GTAMenu.ismouseDOwn Then
                ' The slot's file name is the selected label with "carrec" and ".rrr" removed, so
                ' "carrec12.rrr" becomes "12".
                PATH_FILE(RRR_SLOT) = MENU_ITEMS(GTA_MENU_ITEM).Replace("carrec", "").Replace(".rrr", "")
                Game.Console.Print(PATH_FILE(RRR_SLOT))

                ' The slot number goes in as text beside the path, so the loader knows which slot
                ' to fill.
                If RRR_FileData.loadRRRFromFile(New GTA.ParameterCollection(PATH_FILE(RRR_SLOT), CStr(RRR_SLOT))) Then
                    InterCom.import()

                    MENU_SLOT_INJECTING = PATH_FILE(RRR_SLOT)
                    GTAMenu.clearMenu()
                    RRR_FileData.addPolePositions(8, 5, Nothing)
                    GTAMenu.MENU_GROUP_ID = GTAMenu.MENU_GROUP_NAMES.SlotsExtended
                Else
                    ' On a failed load nothing is imported, but the menu still clears and switches
                    ' as it does on success.
                    GTAMenu.clearMenu()
                    GTAMenu.MENU_GROUP_ID = GTAMenu.MENU_GROUP_NAMES.SlotsExtended
                End If
                GTAMenu.ismouseDOwn = True
            End If
        Else
            GTAMenu.ismouseDOwn = False
        End If


        If Common.getMouseWheel() < 0 And Not GTAMenu.isWheel Then
            ExtraMenu.menuItemDown()
            DrawHUD.showInfo("Selected slot " & RRR_SLOT, False, 5000)
        ElseIf Common.getMouseWheel() > 0 And Not GTAMenu.isWheel Then
            ExtraMenu.menuItemUp()
            DrawHUD.showInfo("Selected slot " & RRR_SLOT, False, 5000)
        End If
        GTAMenu.isWheel = False


        Dim a As Integer
        ' The visible window starts at MENU_OFFSET. With offset 3 and ten full items, rows 0 to 6
        ' show items 3 to 9 and row 7 shows "##".
        For a = 0 To 7
            If MENU_ITEM_FULL.Length > a + MENU_OFFSET Then
                MENU_ITEMS(a) = MENU_ITEM_FULL(a + MENU_OFFSET)
            Else
                MENU_ITEMS(a) = "##"
            End If
        Next
    End Sub


    Public Sub drawRecMenu()

        If Game.Mouse.isButtonDown(MouseButtons.Left) Then
            If Not GTAMenu.ismouseDOwn Then

                If GTA_MENU_ITEM = 0 Then
                    RRRBot.recordingToggle()
                ElseIf GTA_MENU_ITEM = 1 Then
                    FILE_EDITING_ON = True
                    DrawHUD.showInfo("ENTER RRR FILE ID (Number)~n~and press enter", False, 5000)
                ElseIf GTA_MENU_ITEM = 2 Then
                    INIFile.saveBot(PATH_FILE(RRR_SLOT), False)
                    ' The bot settings are saved first. The export runs only when no text file of
                    ' that name exists; otherwise the overwrite question is raised.
                    If File.Exists(Game.InstallFolder & "\scripts\" & InterCom.BOTS(0).PATH_DIR & PATH_FILE(RRR_SLOT) & ".txt") Then
                        RRRBot.OVERWRITE_QUESTION = True
                    Else
                        InterCom.BOTS(0).exportRecord(InterCom.BOTS(0).PATH_DIR & PATH_FILE(RRR_SLOT) & ".txt")
                    End If
                ElseIf GTA_MENU_ITEM = 4 Then

                End If

                GTAMenu.ismouseDOwn = True
            End If
        Else
            If Common.getMouseWheel() < 0 And Not GTAMenu.isWheel Then
                ' The selection is kept between 0 and MENU_CURRENT_TOTAL_ITEMS minus 1.
                If GTA_MENU_ITEM - 1 >= 0 Then
                    GTA_MENU_ITEM -= 1
                End If
                MENU_SLOT_INJECTING = CStr(True)
            ElseIf Common.getMouseWheel() > 0 And Not GTAMenu.isWheel Then
                If GTA_MENU_ITEM + 1 < MENU_CURRENT_TOTAL_ITEMS Then
                    GTA_MENU_ITEM += 1
                End If
                MENU_SLOT_INJECTING = CStr(True)
            Else
                ' The wheel is read only while the left button is up, and isWheel is cleared only
                ' on a frame with no wheel movement.
                GTAMenu.isWheel = False
            End If
            GTAMenu.ismouseDOwn = False

        End If


        If InterCom.BOTS(0).REC Then
            MENU_ITEMS(0) = "STOP"
        Else
            MENU_ITEMS(0) = "START"
        End If

        MENU_ITEMS(1) = "SET FILE"
        MENU_ITEMS(2) = "EXPORT"


        MENU_ITEMS(3) = "##"
        MENU_ITEMS(4) = "##"
        MENU_ITEMS(5) = "##"
        MENU_ITEMS(6) = "##"
        MENU_ITEMS(7) = "##"
    End Sub

End Module
