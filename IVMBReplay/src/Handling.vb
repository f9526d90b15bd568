' Lets the player tune the handling of the vehicle they are sitting in from a menu, one call per
' update. Each call first reloads six handling values from the vehicle into module fields. While
' Left Shift is held, it turns the mouse wheel into a step up or down on the value of the selected
' row and writes that back to the vehicle. Without Shift the wheel moves the selection instead.
' Both paths share GTA_MENU_ITEM, MENU_CURRENT_TOTAL_ITEMS and the isWheel flag with the other
' menus, and the call ends by rewriting the labels of rows 0 to 5 from the fields.
Imports GTA, GTA.Math, System.Drawing, System.Windows.Forms

Module Handling

    ' The live values of the edited vehicle's handling, as the menu rows show them.
    Dim power, breaks, maxSpeed, collision, deformation, suspension, accel As Single


    ''' <summary>
    ''' Does nothing while the player is on foot, so the fields and labels keep their last values
    ''' until the player is in a vehicle again. Apart from accel, every field is overwritten from
    ''' the vehicle at the start of each call made in a vehicle.
    ''' </summary>
    Public Sub checkHandlingEditor()
        If GTA.Game.LocalPlayer.Character.isSittingInVehicle() Then

            'Default settings
            'We read the vehicle's engine power, in case we change it manually without using the menu
            power = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveForce)

            'We read the vehicle's break power, in case we change it manually without using the menu
            breaks = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fBrakeForce)

            'We read the vehicle's max speed, in case we change it manually without using the menu
            maxSpeed = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fGearRatioSomething)

            'We read the vehicle's Collision value, in case we change it manually without using the menu
            collision = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fCollisionDamageMult)

            'We read the vehicle's Deformation value, in case we change it manually without using the menu
            deformation = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDeformationDamageMult)

            'We read the vehicle's Suspension value, in case we change it manually without using the menu
            suspension = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fSuspensionRaise)


            ' Shift is tested once per call, so with Shift held the wheel edits a value and the
            ' same wheel movement never also moves the selection. The edit branches neither test
            ' nor clear isWheel, unlike the navigation branch below.
            If Game.isKeyPressed(Keys.LShiftKey) = True Then

                ' Scrolling forward (positive wheel) lowers the value and scrolling back raises
                ' it. Each step re-reads the live value from the vehicle and adds the step to it,
                ' so a drive force of 0.30 scrolled back once becomes 0.35.
                If GTA_MENU_ITEM = 0 Then
                    If (getMouseWheel() > 0) Then
                        power = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveForce) - 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveForce, power)
                        DrawHUD.showInfo("Setting engine power to " & power, False, 5000)
                        MENU_ITEMS(0) = "Engine power: " & power
                    ElseIf (getMouseWheel() < 0) Then
                        power = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveForce) + 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveForce, power)
                        DrawHUD.showInfo("Setting engine power to " & power, False, 5000)
                    End If
                End If

                If GTA_MENU_ITEM = 1 Then
                    If (getMouseWheel() > 0) Then
                        breaks = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fBrakeForce) - 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fBrakeForce, breaks)
                        DrawHUD.showInfo("Setting breaks power to " & breaks, False, 5000)
                    ElseIf (getMouseWheel() < 0) Then
                        breaks = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fBrakeForce) + 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fBrakeForce, breaks)
                        DrawHUD.showInfo("Setting breaks power to " & breaks, False, 5000)
                    End If
                End If

                If GTA_MENU_ITEM = 2 Then
                    If (getMouseWheel() > 0) Then
                        ' Max speed moves in steps of 5 and is reported multiplied by 3.6, so one
                        ' step changes the shown value by 18; a stored 50 is reported as 180.
                        maxSpeed = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fGearRatioSomething) - 5
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fGearRatioSomething, maxSpeed)
                        DrawHUD.showInfo("Setting max speed to " & maxSpeed * 3.6, False, 5000)
                    ElseIf (getMouseWheel() < 0) Then
                        maxSpeed = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fGearRatioSomething) + 5
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fGearRatioSomething, maxSpeed)
                        DrawHUD.showInfo("Setting max speed to " & maxSpeed * 3.6, False, 5000)
                    End If
                End If

                If GTA_MENU_ITEM = 3 Then
                    If (getMouseWheel() > 0) Then
                        collision = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fCollisionDamageMult) - 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fCollisionDamageMult, collision)
                        DrawHUD.showInfo("Setting collision to " & collision, False, 5000)
                    ElseIf (getMouseWheel() < 0) Then
                        collision = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fCollisionDamageMult) + 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fCollisionDamageMult, collision)
                        DrawHUD.showInfo("Setting collision to " & collision, False, 5000)
                    End If
                End If

                If GTA_MENU_ITEM = 4 Then
                    If (getMouseWheel() > 0) Then
                        deformation = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDeformationDamageMult) - 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDeformationDamageMult, deformation)
                        DrawHUD.showInfo("Setting deformation to " & deformation, False, 5000)
                    ElseIf (getMouseWheel() < 0) Then
                        deformation = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDeformationDamageMult) + 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDeformationDamageMult, deformation)
                        DrawHUD.showInfo("Setting deformation to " & deformation, False, 5000)
                    End If
                End If

                If GTA_MENU_ITEM = 5 Then
                    If (getMouseWheel() > 0) Then
                        suspension = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fSuspensionRaise) - 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fSuspensionRaise, suspension)
                        DrawHUD.showInfo("Setting suspension to " & suspension, False, 5000)
                    ElseIf (getMouseWheel() < 0) Then
                        suspension = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fSuspensionRaise) + 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fSuspensionRaise, suspension)
                        DrawHUD.showInfo("Setting suspension to " & suspension, False, 5000)
                    End If
                End If

                ' Row 6 edits the drive inertia through accel, which, unlike the other fields, is
                ' not reloaded at the top of the call and is not written to any menu label in this
                ' method.
                If GTA_MENU_ITEM = 6 Then
                    If (getMouseWheel() > 0) Then
                        accel = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveInertia) - 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveInertia, accel)
                        DrawHUD.showInfo("Setting accelariton to " & accel, False, 5000)
                    ElseIf (getMouseWheel() < 0) Then
                        accel = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveInertia) + 0.05
                        CHandlingData.setModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveInertia, accel)
                        DrawHUD.showInfo("Setting accelariton to " & accel, False, 5000)
                    End If
                End If

            Else


                ' Without Shift the wheel moves the selection one row per call, clamped to 0
                ' through MENU_CURRENT_TOTAL_ITEMS minus 1: with 7 items, row 6 scrolled forward
                ' stays at 6. No movement happens while isWheel is set.
                If getMouseWheel() < 0 And Not isWheel Then

                    If (GTA_MENU_ITEM - 1) >= 0 Then
                        GTA_MENU_ITEM = GTA_MENU_ITEM - 1
                    End If

                ElseIf getMouseWheel() > 0 And Not isWheel Then

                    If (GTA_MENU_ITEM + 1) < MENU_CURRENT_TOTAL_ITEMS Then
                        GTA_MENU_ITEM = GTA_MENU_ITEM + 1
                    End If
                End If

                ' isWheel is cleared on every non-Shift call whether or not the wheel moved, so it
                ' blocks navigation for at most one call.
                isWheel = False


            End If

            ' Labels are rebuilt from the fields on every call in a vehicle, so they follow both
            ' the edits above and the values read at the top of the call.
            MENU_ITEMS(0) = "Engine power: " & power
            MENU_ITEMS(1) = "Break power: " & breaks
            ' Max speed is shown rounded down to whole km/h: 41.7 times 3.6 is 150.12, shown as
            ' 150.
            MENU_ITEMS(2) = "Max Speed: " & Math.Floor(maxSpeed * 3.6) & " km/h"
            MENU_ITEMS(3) = "Collision: " & collision
            MENU_ITEMS(4) = "Deformation: " & deformation
            MENU_ITEMS(5) = "Suspension: " & suspension

        End If
        End Sub


 End Module
