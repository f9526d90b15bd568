' Draws and handles the playback menu for the slot in RRR_SLOT. Each call turns the slot's
' recording status into a suffix for the menu title. A click is acted on once per press using
' ismouseDOwn, and with the button up the wheel moves the selection. The call then rewrites rows 0
' to 7 and ExtraMenu.MENU_NAME.
Imports GTA, GTA.Math, System.Drawing, System.Windows.Forms

Public Module Menu_SlotExtended

    Public Sub drawSlotsMenuExtended()

        Dim SUFFIX_RRR(0) As String

        ' Status maps to a title suffix: 0 is null, 1 is OK, 2 to 99 is Playing, and 100 or more
        ' is Bad. A negative status matches none of these, so the suffix stays Nothing and the
        ' title ends after the slot number.
        Dim recStatus = RRR_FileData.getRecStatus(RRR_SLOT)

        If recStatus = 0 Then
            SUFFIX_RRR(0) = " # ~w~null"
        End If

        If recStatus = 1 Then
            SUFFIX_RRR(0) = " # ~g~OK"
        End If

        If recStatus > 1 And recStatus < 100 Then
            SUFFIX_RRR(0) = " # ~g~Playing"
        End If

        If recStatus >= 100 Then
            SUFFIX_RRR(0) = " # ~r~Bad"
        End If

        If Game.Mouse.isButtonDown(MouseButtons.Left) = True Then

            ' ismouseDOwn is set only after the action runs and is cleared only in the button-up
            ' branch, so a held button triggers a single action.
            If Not ismouseDOwn = True Then
                If GTA_MENU_ITEM = 0 Then
                    ' The folder is scanned first, then the Files group is selected by assigning
                    ' MENU_GROUP_ID directly rather than through gotoMenu.
                    RRR_FileData.scanFolderOnce()
                    MENU_GROUP_ID = MENU_GROUP_NAMES.Files
                ElseIf GTA_MENU_ITEM = 1 Then
                    RRR_CreateAndReload.createBotAndPlay(RRR_SLOT, True, FloatValue, False)

                ElseIf GTA_MENU_ITEM = 2 Then
                    RRR_CreateAndReload.createBotAndPlay(RRR_SLOT, False, FloatValue, False)
                ElseIf GTA_MENU_ITEM = 3 Then
                    RRR_CreateAndReload.createBotAndPlay(RRR_SLOT, False, FloatValue, True)
                ElseIf GTA_MENU_ITEM = 4 Then
                    If Game.Exists(WEB_CAM) And WEB_CAM_STATE = True Then
                        If CarrecInOut.record.Count > 0 Then
                            WEB_CAM.Position = RRR_FileData.readPosFromMemory(RRR_SLOT, 0)
                        End If
                    Else
                        If Not Game.LocalPlayer.Character.isSittingInVehicle() Then
                            Dim startPos = RRR_FileData.readPosFromMemory(RRR_SLOT, 0)
                            ' A start position of (0, 0, 0) is treated as nothing recorded, so
                            ' neither the player nor the vehicle moves. The camera teleport above
                            ' has no such check.
                            If Not startPos = New Vector3(0.0F, 0.0F, 0.0F) Then
                                Game.LocalPlayer.Character.Position = startPos
                            End If
                        Else
                            Dim startPos = RRR_FileData.readPosFromMemory(RRR_SLOT, 0)
                            If Not startPos = New Vector3(0.0F, 0.0F, 0.0F) Then
                                ' startPos is used only for the zero check, and the vehicle is updated
                                ' from the slot itself.
                                RRR_CreateAndReload.updateVehicleRotationWithMatrix(Game.LocalPlayer.Character.CurrentVehicle, RRR_SLOT)
                            End If
                        End If
                    End If
                ElseIf GTA_MENU_ITEM = 6 Then
                    gotoMenu(MENU_GROUP_NAMES.PlayBackSettings, False)
                ElseIf GTA_MENU_ITEM = 7 Then
                    gotoMenu(MENU_GROUP_NAMES.Slots, False)
                ElseIf GTA_MENU_ITEM = 5 Then
                    ' Row 5 calls toggleAllRRRPause; its label below swaps between Pause and
                    ' Unpause according to RRRBot.IS_PAUSED.
                    toggleAllRRRPause()
                End If

                ismouseDOwn = True
            End If
        Else
            If getMouseWheel() < 0 And Not isWheel Then
                If (GTA_MENU_ITEM - 1) >= 0 Then
                    GTA_MENU_ITEM = GTA_MENU_ITEM - 1
                End If
                ' MENU_SLOT_INJECTING is set to True on any wheel turn, even when the selection is
                ' already at an edge and does not move.
                MENU_SLOT_INJECTING = True
            ElseIf getMouseWheel() > 0 And Not isWheel Then
                If (GTA_MENU_ITEM + 1) < MENU_CURRENT_TOTAL_ITEMS Then
                    GTA_MENU_ITEM = GTA_MENU_ITEM + 1
                End If
                MENU_SLOT_INJECTING = True
            End If
            ismouseDOwn = False
            isWheel = False
        End If

        ' Row 0 shows the file path stored for the current slot in PATH_FILE.
        MENU_ITEMS(0) = "Import ( " & PATH_FILE(RRR_SLOT) & " )"
        MENU_ITEMS(1) = "Play with AI"
        MENU_ITEMS(2) = "Play default"
        MENU_ITEMS(3) = "Play looped"
        If (RRRBot.IS_PAUSED = True) Then
            MENU_ITEMS(5) = "Unpause playback"
        Else
            MENU_ITEMS(5) = "Pause playback"
        End If
        MENU_ITEMS(4) = "Teleport"
        MENU_ITEMS(6) = "Settings"
        MENU_ITEMS(7) = "Select slot"


        ' Example: slot 3 with status 1 gives the title "# Slot 3 # ~g~OK".
        ExtraMenu.MENU_NAME = "# Slot " & RRR_SLOT & SUFFIX_RRR(0)


    End Sub


End Module
