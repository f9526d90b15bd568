' Drives the best-times menus: one routine handles a four-entry score menu that loads scores by
' slot, vehicle display name or drive force, or switches menus, and two others fill MENU_ITEMS
' with driver rows sorted by time. All three share the ismouseDOwn and isWheel flags, so a held
' left button acts only once until it is released. Times are stored in milliseconds and sorted
' ascending, so the smallest time is listed first.
Imports GTA
Imports GTA.Native

Module BestTimes
	Public Sub drawHighScoresMenu()
		' A click acts only on the first frame it is held, because ismouseDOwn is set then and
		' cleared once the button is released.
		If Game.Mouse.isButtonDown(Windows.Forms.MouseButtons.Left) Then
			If ismouseDOwn = False Then
				If GTA_MENU_ITEM = 0 Then
					' The first argument to importScores picks the category (0, 1 or 2), and the
					' second is its key: the slot path value, the vehicle display name, or the
					' drive force as text.
					importScores(0, Val(PATH_FILE(RRR_SLOT)))
					gotoMenu(MENU_GROUP_NAMES.Scores, False)
				ElseIf GTA_MENU_ITEM = 1 Then
					If Game.LocalPlayer.Character.isSittingInVehicle() Then
						importScores(1, Native.Function.Call(Of String)("GET_DISPLAY_NAME_FROM_VEHICLE_MODEL", New Parameter() {CType(Game.LocalPlayer.Character.CurrentVehicle.Model.Hash, Parameter)}))
						gotoMenu(MENU_GROUP_NAMES.Scores, False)
					End If
				ElseIf GTA_MENU_ITEM = 2 Then
					If Game.LocalPlayer.Character.isSittingInVehicle() Then
						Dim DriveForce As Single
						DriveForce = CHandlingData.getModelHandlingFloat(Game.LocalPlayer.Character.CurrentVehicle, CHandlingData.CVehicleInfo.m_fDriveForce)
						importScores(2, CStr(DriveForce))
						gotoMenu(MENU_GROUP_NAMES.Scores, False)
					End If
				ElseIf GTA_MENU_ITEM = 3 Then
					If Game.LocalPlayer.Character.isSittingInVehicle() Then
						gotoMenu(MENU_GROUP_NAMES.ScoresCurrentRace, False)
					End If
				End If
				ismouseDOwn = True
			End If
		Else
			' A negative wheel value moves the selection toward index 0, and a positive one moves
			' it up to MENU_CURRENT_TOTAL_ITEMS - 1.
			If getMouseWheel() < 0 And isWheel = False Then
				MENU_SLOT_INJECTING = CStr(True)

				If GTA_MENU_ITEM > 0 Then GTA_MENU_ITEM -= 1
			ElseIf getMouseWheel() > 0 And isWheel = False Then
				If GTA_MENU_ITEM + 1 < MENU_CURRENT_TOTAL_ITEMS Then GTA_MENU_ITEM += 1
				MENU_SLOT_INJECTING = CStr(True)
			End If
			ismouseDOwn = False
			isWheel = False
		End If

		' These labels are rewritten on every call, and their order must match the GTA_MENU_ITEM
		' branches 0 to 3 above.
		MENU_ITEMS(0) = "ALL TIME BEST"
		MENU_ITEMS(1) = "ONLY THIS VEHICLE"
		MENU_ITEMS(2) = "ALL SIMILAR CARS"
		MENU_ITEMS(3) = "CURRENT RACE"

	End Sub

	Public Sub showBestTimes()
		Dim TimesArray(BEST_TIMES.Count() - 1) As Integer
		Dim DriversArray(BEST_TIMES.Count() - 1) As String
		Dim i As Integer
		Dim j As Integer

		If BEST_TIMES.Count() > 0 Then
			For i = 0 To BEST_TIMES.Count() - 1
				TimesArray(i) = BEST_TIMES(i)
				DriversArray(i) = BEST_DRIVERS(i)
			Next
		End If

		' Sorting with times as keys reorders the driver names along with them, so {90500, 61000}
		' puts the 61000 row first.
		Array.Sort(TimesArray, DriversArray)

		For j = 0 To TimesArray.Length - 1
			' Rows beyond the length of MENU_ITEMS are dropped.
			If MENU_ITEMS.Length > j Then
				' The milliseconds are converted to whole seconds with rounding, so 61500 becomes
				' 62 and prints as 00:01:02.
				Dim ts As TimeSpan = New TimeSpan(0, 0, 0, CType(TimesArray(j) / 1000, Integer))
				MENU_ITEMS(j) = DriversArray(j) & " | ~y~" & ts.ToString
			End If
		Next
	End Sub
	Public Sub showBestTimesExtended()
		If R3_Scores.GlobalScore Is Nothing Then
			Exit Sub
		End If

		If R3_Scores.GlobalScore.Items.Count() = 0 Then
			Exit Sub
		End If

		If R3_Scores.GlobalScore.Items Is Nothing Then
			Exit Sub
		End If

		If R3_Scores.GlobalScore.isReady = False Then
			Exit Sub
		End If

		If R3_Scores.CLEARING_SCORE = True Then
			Exit Sub
		End If

		If Game.Mouse.isButtonDown(Windows.Forms.MouseButtons.Left) Then
			If ismouseDOwn = False Then
				' A click asks for the detail text of the selected row, which is then shown until
				' getTimerA() passes the current value plus 10000.
				R3_Scores.GlobalScore.getScoreText(GTAMenu.GTA_MENU_ITEM)
				SHOW_LONG_TEXT = True
				LONG_TEXT_DELAY = getTimerA() + 10000
			End If
			ismouseDOwn = True
		Else
			ismouseDOwn = False
			If getMouseWheel() < 0 And isWheel = False Then
				If GTA_MENU_ITEM > 0 Then GTA_MENU_ITEM -= 1
			ElseIf getMouseWheel() > 0 And isWheel = False Then
				If GTA_MENU_ITEM + 1 < MENU_CURRENT_TOTAL_ITEMS Then GTA_MENU_ITEM += 1
			End If
			isWheel = False
		End If


		If R3_Scores.GlobalScore.Items.Count() = 0 Then
			Exit Sub
		End If

		If R3_Scores.GlobalScore Is Nothing Then
			Exit Sub
		End If
		If R3_Scores.GlobalScore.Items.Count() = 0 Then
			Exit Sub
		End If

		If R3_Scores.GlobalScore.Items Is Nothing Then
			Exit Sub
		End If

		Dim TimesArray(R3_Scores.GlobalScore.Items.Count() - 1) As Integer
		Dim DriversArray(R3_Scores.GlobalScore.Items.Count() - 1) As String

		Game.Console.Print(CStr(R3_Scores.GlobalScore.Items.Count() - 1))

		If R3_Scores.GlobalScore.Items.Count() > 0 Then

			For i As Integer = 0 To R3_Scores.GlobalScore.Items.Count() - 1
				TimesArray(i) = R3_Scores.GlobalScore.Items(i).ScoreTime
				' Car names are joined to driver names here, so they are sorted along with them.
				DriversArray(i) = R3_Scores.GlobalScore.Items(i).DriverName & " | " & R3_Scores.GlobalScore.Items(i).Car
			Next

			Array.Sort(TimesArray, DriversArray)

			If TimesArray.Length = 0 Then
				Exit Sub
			End If

			For j As Integer = 0 To TimesArray.Length - 1
				If MENU_ITEMS.Length > j Then
					Dim ts As TimeSpan = New TimeSpan(0, 0, 0, CType(TimesArray(j) / 1000, Integer))
					MENU_ITEMS(j) = DriversArray(j) & " | ~y~" & ts.ToString
				End If
			Next
		End If

	End Sub
End Module
