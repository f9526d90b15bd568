' Two handlers for fixed menus of up to eight rows, each called once per update while its menu is
' open. Both follow one pattern: with the left button up, the mouse wheel moves GTA_MENU_ITEM
' within 0 to MENU_CURRENT_TOTAL_ITEMS minus 1 and plays MENU_SOUND if one is set. With the button
' down, ismouseDOwn lets only the first call of a press act on the selected row, by switching menu
' group, starting playback of the current slot, teleporting, or unloading. Each call ends by
' rewriting the row labels.
Imports GTA, GTA.Math, System.Drawing, System.Windows.Forms

Public Module MainMenu

    ''' <summary>
    ''' Slot menu with playback actions on rows 1 to 4. Rows 1 to 3 differ only in the two Boolean
    ''' flags passed to createBotAndPlay.
    ''' </summary>
    Public Sub extraMenus()


        'Create the menu's here

        If Not Game.Mouse.isButtonDown(MouseButtons.Left) = True Then
            ismouseDOwn = False
            If getMouseWheel() < 0 And Not isWheel Then
                ' The sound plays only when the move will really happen, so scrolling past the top
                ' or bottom row stays silent.
                If Not MENU_SOUND = "" And (GTA_MENU_ITEM - 1) >= 0 Then
                    DrawHUD.playSound(MENU_SOUND, -1)
                End If
                If (GTA_MENU_ITEM - 1) >= 0 Then
                    GTA_MENU_ITEM = GTA_MENU_ITEM - 1
                End If
            ElseIf getMouseWheel() > 0 And Not isWheel Then
                If Not MENU_SOUND = "" And (GTA_MENU_ITEM + 1) < MENU_CURRENT_TOTAL_ITEMS Then
                    DrawHUD.playSound(MENU_SOUND, -1)
                End If
                If (GTA_MENU_ITEM + 1) < MENU_CURRENT_TOTAL_ITEMS Then
                    GTA_MENU_ITEM = GTA_MENU_ITEM + 1
                End If
            End If
            ' isWheel is cleared on every call made with the button up, so it suppresses wheel
            ' navigation for that one call only.
            isWheel = False
        Else

            ' A press is acted on once. ismouseDOwn stays True while the button is held and is
            ' cleared only on release, so holding the button does not repeat the action on every
            ' call.
            If Not ismouseDOwn = True Then
                ismouseDOwn = True


                If GTA_MENU_ITEM = 0 Then
                    gotoMenu(MENU_GROUP_NAMES.Slots, False)
                ElseIf GTA_MENU_ITEM = 1 Then
                    RRR_CreateAndReload.createBotAndPlay(RRR_SLOT, True, FloatValue, False)
                ElseIf GTA_MENU_ITEM = 2 Then
                    RRR_CreateAndReload.createBotAndPlay(RRR_SLOT, False, FloatValue, False)
                ElseIf GTA_MENU_ITEM = 3 Then
                    RRR_CreateAndReload.createBotAndPlay(RRR_SLOT, False, FloatValue, True)
                ElseIf GTA_MENU_ITEM = 4 Then
                    ' When WEB_CAM exists and WEB_CAM_STATE is on, teleport moves the camera
                    ' instead of the player, and only if CarrecInOut.record holds entries.
                    ' Otherwise a player on foot is moved to the slot's first recorded position,
                    ' and a player in a vehicle has the vehicle updated from the slot.
                    If Game.Exists(WEB_CAM) And WEB_CAM_STATE = True Then
                        If CarrecInOut.record.Count > 0 Then
                            WEB_CAM.Position = RRR_FileData.readPosFromMemory(RRR_SLOT, 0)
                        End If
                    Else
                        If Not Game.LocalPlayer.Character.isSittingInVehicle() Then
                            Game.LocalPlayer.Character.Position = RRR_FileData.readPosFromMemory(RRR_SLOT, 0)
                        Else
                            RRR_CreateAndReload.updateVehicleRotationWithMatrix(Game.LocalPlayer.Character.CurrentVehicle, RRR_SLOT)
                        End If
                    End If
                ElseIf GTA_MENU_ITEM = 5 Then 'Settings
                    ' MENU_SLOT_INJECTING is given a string before Settings or Extras opens, while
                    ' the slot and models menus assign True to it on wheel movement.
                    MENU_SLOT_INJECTING = "something"
                    gotoMenu(MENU_GROUP_NAMES.Settings, False)
                ElseIf GTA_MENU_ITEM = 6 Then 'Extras
                    MENU_SLOT_INJECTING = "something"
                    gotoMenu(MENU_GROUP_NAMES.Extras, False)
                ElseIf GTA_MENU_ITEM = 7 Then 'Unload
                    RRR_FileData.clearAllData()
                    RRR_FileData.clearAll(True)
                End If


            End If

        End If


        ' Repeats the release check after the click handling, so ismouseDOwn is False on any call
        ' that ends with the button up.
        If Not Game.Mouse.isButtonDown(MouseButtons.Left) Then
            ismouseDOwn = False
        End If

        '---------------------------------------------------------------------------------------------------------------
        If True Then
            MENU_ITEMS(0) = "IMPORT"
            MENU_ITEMS(1) = "PLAY WITH AI"
            MENU_ITEMS(2) = "PLAY DEFAULT"
            MENU_ITEMS(3) = "PLAY LOOPED"
            MENU_ITEMS(4) = "TELEPORT"
            MENU_ITEMS(5) = "SETTINGS"
            MENU_ITEMS(6) = "EXTRAS"
            MENU_ITEMS(7) = "UNLOAD"
        End If
        '---------------------------------------------------------------------------------------------------------------

    End Sub

    ''' <summary>
    ''' Top-level menu: rows 0 to 3 only switch menu groups and row 4 unloads; this menu starts no
    ''' playback itself.
    ''' </summary>
    Public Sub mainMenuNew()

        'Create the menu's here

        If Not Game.Mouse.isButtonDown(MouseButtons.Left) = True Then
            ismouseDOwn = False
            If getMouseWheel() < 0 And Not isWheel Then
                If Not MENU_SOUND = "" And (GTA_MENU_ITEM - 1) >= 0 Then
                    DrawHUD.playSound(MENU_SOUND, -1)
                End If
                If (GTA_MENU_ITEM - 1) >= 0 Then
                    GTA_MENU_ITEM = GTA_MENU_ITEM - 1
                End If
            ElseIf getMouseWheel() > 0 And Not isWheel Then
                If Not MENU_SOUND = "" And (GTA_MENU_ITEM + 1) < MENU_CURRENT_TOTAL_ITEMS Then
                    DrawHUD.playSound(MENU_SOUND, -1)
                End If
                If (GTA_MENU_ITEM + 1) < MENU_CURRENT_TOTAL_ITEMS Then
                    GTA_MENU_ITEM = GTA_MENU_ITEM + 1
                End If
            End If
            isWheel = False
        Else
            If Not ismouseDOwn = True Then
                ismouseDOwn = True

                If GTA_MENU_ITEM = 0 Then
                    gotoMenu(MENU_GROUP_NAMES.SlotsExtended, False)
                ElseIf GTA_MENU_ITEM = 1 Then
                    gotoMenu(MENU_GROUP_NAMES.RecMenu, False)
                ElseIf GTA_MENU_ITEM = 2 Then
                    MENU_SLOT_INJECTING = "something"
                    gotoMenu(MENU_GROUP_NAMES.Settings, False)
                ElseIf GTA_MENU_ITEM = 3 Then
                    MENU_SLOT_INJECTING = "something"
                    gotoMenu(MENU_GROUP_NAMES.Extras, False)
                ElseIf GTA_MENU_ITEM = 4 Then 'Unload
                    RRR_FileData.clearAllData()
                    RRR_FileData.clearAll(True)
                End If
            End If
        End If

            If Not Game.Mouse.isButtonDown(MouseButtons.Left) Then
                ismouseDOwn = False
            End If


            '(2nd) Text for the menus, here.

            '---------------------------------------------------------------------------------------------------------------
            MENU_ITEMS(0) = "PLAYBACK"
            MENU_ITEMS(1) = "RECORDING"
            MENU_ITEMS(2) = "SETTINGS"
            MENU_ITEMS(3) = "EXTRAS"
            MENU_ITEMS(4) = "UNLOAD"
            ' Rows 5 to 7 get a placeholder, overwriting any label that a menu with more rows left
            ' in those positions.
            MENU_ITEMS(5) = "##"
            MENU_ITEMS(6) = "##"
            MENU_ITEMS(7) = "##"
            '---------------------------------------------------------------------------------------------------------------

    End Sub

End Module
