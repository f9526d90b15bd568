' Handles per-frame input for two settings pages and passes the edited values on to live recording
' vehicles. drawSettingsMenu and drawPlaybackSettingsMenu read the left mouse button and the
' wheel. They either move the highlighted row in GTA_MENU_ITEM or, with left Shift held, change
' the value on that row, and then refill MENU_ITEMS with their labels. Edited friction and
' per-slot playback speed stay in shared state until applySettings copies them onto each vehicle
' in REC_CAR2.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms

Module SettingsMenu

    ''' <summary>
    ''' Called each frame while the main settings page is shown. Clicking row 0 opens the playback
    ''' page, and with Shift held the wheel edits recording density on row 1 or the z offset on row
    ''' 2.
    ''' </summary>
    Public Sub drawSettingsMenu()

        If (Game.Mouse.isButtonDown(MouseButtons.Left)) Then
            ' ismouseDOwn makes a held button act only on its first frame, and the Else branch
            ' clears it once the button is released.
            If [ismouseDOwn] = False Then
                If GTA_MENU_ITEM = 0 Then
                    gotoMenu(MENU_GROUP_NAMES.PlaybackEdit, False)
                End If

                showInfo("Selected slot " & RRR_SLOT, False, 5000)

                [ismouseDOwn] = True
            End If
        Else
            ' With Shift, this wheel direction raises the value on the current row. Without Shift
            ' it moves the highlight up and stops at row 0.
            If getMouseWheel() < 0 And [isWheel] = False Then
                If Game.isKeyPressed(Keys.LShiftKey) Then
                    If GTA_MENU_ITEM = 1 Then
                        BOTS(0).REC_DENSITY += 0.5
                        showInfo("Rec density set to: " & BOTS(0).REC_DENSITY, False, 5000)
                    ElseIf GTA_MENU_ITEM = 2 Then
                        ' Each notch changes the offset by 0.01, so ten notches move it by 0.1.
                        FloatValue += 0.01
                        showInfo("Rec z offset to: " & FloatValue, False, 5000)
                    End If
                Else
                    If GTA_MENU_ITEM - 1 >= 0 Then
                        GTA_MENU_ITEM -= 1
                    End If
                    MENU_SLOT_INJECTING = True
                End If
            ElseIf getMouseWheel() > 0 And [isWheel] = False Then
                If Game.isKeyPressed(Keys.LShiftKey) Then
                    If GTA_MENU_ITEM = 1 Then
                        BOTS(0).REC_DENSITY -= 0.5
                        showInfo("Rec density set to: " & BOTS(0).REC_DENSITY, False, 5000)
                    ElseIf GTA_MENU_ITEM = 2 Then
                        FloatValue -= 0.01
                        showInfo("Rec z offset to: " & FloatValue, False, 5000)
                    End If
                Else
                    ' Keeps the highlight below MENU_CURRENT_TOTAL_ITEMS, so with four items the
                    ' last reachable row is 3.
                    If GTA_MENU_ITEM + 1 < MENU_CURRENT_TOTAL_ITEMS Then
                        GTA_MENU_ITEM += 1
                    End If
                    MENU_SLOT_INJECTING = True
                End If

            Else
                [isWheel] = False
            End If
            [ismouseDOwn] = False
            ' While the button is up, the value of an editable row is shown again every frame so
            ' it stays on screen.
            If GTA_MENU_ITEM = 1 Then
                showInfo("Rec density: " & BOTS(0).REC_DENSITY, False, 5000)
            ElseIf GTA_MENU_ITEM = 2 Then
                showInfo("Rec z offset: " & FloatValue, False, 5000)
            End If
        End If

        MENU_ITEMS(0) = "TWEAK AI PLAYBACK"
        MENU_ITEMS(1) = "SET REC DENSITY"
        MENU_ITEMS(2) = "Z-AXIS OFFSET"
        MENU_ITEMS(3) = "##"

    End Sub

    ''' <summary>
    ''' Playback page: with Shift held, the wheel adjusts front friction (row 0), rear friction (row
    ''' 1) or the selected slot's playback speed (row 2), and clicking row 3 calls applySettings.
    ''' Values are only stored here and reach vehicles after that click.
    ''' </summary>
    Public Sub drawPlaybackSettingsMenu()

        If (Game.Mouse.isButtonDown(MouseButtons.Left)) Then
            If [ismouseDOwn] = False Then
                If GTA_MENU_ITEM = 3 Then
                    applySettings()
                End If

                [ismouseDOwn] = True
            End If
        Else
            If getMouseWheel() < 0 And [isWheel] = False Then
                If Game.isKeyPressed(Keys.LShiftKey) Then
                    If GTA_MENU_ITEM = 0 Then
                        BOTS(0).FRICTION_FRONT_FIX -= 0.5
                        showInfo("Setting friction to: " & BOTS(0).FRICTION_FRONT_FIX, False, 5000)
                    ElseIf GTA_MENU_ITEM = 1 Then
                        BOTS(0).FRICTION_REAR_FIX -= 0.5
                        showInfo("Setting friction to: " & BOTS(0).FRICTION_REAR_FIX, False, 5000)

                    ElseIf GTA_MENU_ITEM = 2 Then
                        ' Speed steps finely at or below 1 and coarsely above it, so 1.0 drops to
                        ' 0.95 while 1.5 drops to 1.0.
                        If NEW_RRR_LIST(RRR_SLOT).PLAYBACK_SPEED <= 1 Then
                            NEW_RRR_LIST(RRR_SLOT).PLAYBACK_SPEED -= 0.05
                        Else
                            NEW_RRR_LIST(RRR_SLOT).PLAYBACK_SPEED -= 0.5
                        End If

                        showInfo("Setting friction to: " & NEW_RRR_LIST(RRR_SLOT).PLAYBACK_SPEED, False, 5000)
                    End If
                Else
                    If GTA_MENU_ITEM - 1 >= 0 Then
                        GTA_MENU_ITEM -= 1
                    End If
                    MENU_SLOT_INJECTING = True
                End If
                ' After a notch is handled, the next frame skips both wheel branches and reaches
                ' the Else that clears the flag. A continuous wheel reading therefore acts on
                ' every other frame.
                [isWheel] = True
            ElseIf getMouseWheel() > 0 And [isWheel] = False Then
                If Game.isKeyPressed(Keys.LShiftKey) Then
                    If GTA_MENU_ITEM = 0 Then
                        BOTS(0).FRICTION_FRONT_FIX += 0.5
                        showInfo("Setting friction to: " & BOTS(0).FRICTION_FRONT_FIX, False, 5000)
                    ElseIf GTA_MENU_ITEM = 1 Then
                        BOTS(0).FRICTION_REAR_FIX += 0.5
                        showInfo("Setting friction to: " & BOTS(0).FRICTION_REAR_FIX, False, 5000)

                    ElseIf GTA_MENU_ITEM = 2 Then
                        ' The strict comparison mirrors the decrement, so 1.0 rises to 1.5 while
                        ' 0.95 rises by 0.05 to about 1.0. This lets the fine and coarse ranges
                        ' meet at 1.
                        If NEW_RRR_LIST(RRR_SLOT).PLAYBACK_SPEED < 1 Then
                            NEW_RRR_LIST(RRR_SLOT).PLAYBACK_SPEED += 0.05
                        Else
                            NEW_RRR_LIST(RRR_SLOT).PLAYBACK_SPEED += 0.5
                        End If

                        showInfo("Setting friction to: " & NEW_RRR_LIST(RRR_SLOT).PLAYBACK_SPEED, False, 5000)

                    End If
                Else
                    If GTA_MENU_ITEM + 1 < MENU_CURRENT_TOTAL_ITEMS Then
                        GTA_MENU_ITEM += 1
                    End If
                    MENU_SLOT_INJECTING = True
                End If
                [isWheel] = True
            Else
                [isWheel] = False
            End If

            [ismouseDOwn] = False
        End If


        MENU_ITEMS(0) = "FRONT WHEEL FRICTION"
        MENU_ITEMS(1) = "REAR WHEEL FRICTION"
        MENU_ITEMS(2) = "DEFAUT PLAYBACK SPEED"
        MENU_ITEMS(3) = "~y~APPLY"
        MENU_ITEMS(4) = "##"
        MENU_ITEMS(5) = "##"
        MENU_ITEMS(6) = "##"
        MENU_ITEMS(7) = "##"

    End Sub

    ''' <summary>
    ''' Copies the edited friction onto every existing recording vehicle. Vehicles running the
    ''' selected slot's recording also get that slot's playback speed.
    ''' </summary>
    Public Sub applySettings()

        ' slot indexes BOT_RRR_ID in step with REC_CAR2, so it must also advance for vehicles that
        ' no longer exist. That is why the increment sits outside the Exists check.
        Dim slot As Integer = 0

        For Each slotcar As GTA.Vehicle In REC_CAR2
            If Game.Exists(slotcar) Then
                With DirectCast(slotcar, GTA.base.iAddressableObject)
                    ' Front friction goes to wheels 0 and 2 and rear friction to wheels 1 and 3,
                    ' set as floats at those offsets from the vehicle's memory address.
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel0Friction, CUInt(.MemoryAddress), BOTS(0).FRICTION_FRONT_FIX)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel1Friction, CUInt(.MemoryAddress), BOTS(0).FRICTION_REAR_FIX)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel2Friction, CUInt(.MemoryAddress), BOTS(0).FRICTION_FRONT_FIX)
                    MemBiter.Functions.SetFloat(CVehicle.EntityOffset.Wheel3Friction, CUInt(.MemoryAddress), BOTS(0).FRICTION_REAR_FIX)

                    ' Speed changes only when this vehicle's recording id is the selected slot,
                    ' that recording has loaded and playback is still running on the vehicle.
                    If BOT_RRR_ID(slot) = RRR_SLOT Then
                        If GTA.Native.Function.Call(Of Boolean)("HAS_CAR_RECORDING_BEEN_LOADED", BOT_RRR_ID(slot)) = True Then
                            If GTA.Native.Function.Call(Of Boolean)("IS_PLAYBACK_GOING_ON_FOR_CAR", slotcar, BOT_RRR_ID(slot)) Then
                                GTA.Native.Function.Call("SET_PLAYBACK_SPEED", slotcar, NEW_RRR_LIST(BOT_RRR_ID(slot)).PLAYBACK_SPEED)
                            End If
                        End If
                    End If
                End With
            End If
            slot += 1

        Next

    End Sub

End Module
