' Builds the slot list page each frame: each of the eight recording slots gets a label made from
' its file path and a status word, and the selected slot is checked. A single click stores the
' slot in RRR_SLOT and opens the extended slot menu. A click within 500 getTimerA ticks of the
' previous one counts as a double click and leaves the selection unchanged.
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms

Module Slots

    Public Sub showSlots()

        Dim names(7) As String
        ' Menu rows are 0-based and slots are 1-based, so row n maps to slot n+1 in getRecStatus,
        ' RRR_SLOT and PATH_FILE.
        For slot As Integer = 0 To 7
            Dim status As Integer = getRecStatus(slot + 1)
            ' Status 0 shows null, 1 shows OK, 2 to 99 shows Playing and 100 or more shows Bad. A
            ' negative status leaves the entry unset, which concatenates as empty text.
            If status = 0 Then
                names(slot) = " # ~w~null"
            End If
            If status = 1 Then
                names(slot) = " # ~g~OK"
            End If
            If status > 1 And status < 100 Then
                names(slot) = " # ~g~Playing"
            End If
            If status >= 100 Then
                names(slot) = " # ~r~Bad"
            End If

            If RRR_SLOT = slot + 1 Then
                MENU_CHECKED(slot) = True
            Else
                MENU_CHECKED(slot) = False
            End If
        Next


        If (Game.Mouse.isButtonDown(MouseButtons.Left)) Then
            If [ismouseDOwn] = False Then

                If [ismouseDOwn] = False Then
                    ' Each first press records the timer plus 500. A press at 1000 sets the mark
                    ' to 1500, so a next press at 1300 counts as a double click.
                    If dblClickCheck > getTimerA() Then
                        isDoubleClick = True
                    Else
                        isDoubleClick = False
                    End If

                    dblClickCheck = getTimerA() + 500
                End If

                ' Only a single click changes RRR_SLOT and switches menus, while the info line is
                ' shown either way.
                If isDoubleClick = False Then
                    RRR_SLOT = GTA_MENU_ITEM + 1
                    gotoMenu(MENU_GROUP_NAMES.SlotsExtended, False)
                    MENU_SLOT_INJECTING = ""
                End If
                showInfo("Selected slot " & RRR_SLOT, False, 5000)
                [ismouseDOwn] = True
            End If
        Else
            If getMouseWheel() < 0 And [isWheel] = False Then
                If GTA_MENU_ITEM - 1 >= 0 Then
                    GTA_MENU_ITEM -= 1

                End If
                MENU_SLOT_INJECTING = True

            ElseIf getMouseWheel() > 0 And [isWheel] = False Then

                If GTA_MENU_ITEM + 1 < MENU_CURRENT_TOTAL_ITEMS Then
                    GTA_MENU_ITEM += 1

                End If
                MENU_SLOT_INJECTING = True
            End If

            [ismouseDOwn] = False

            [isWheel] = False
        End If

        MENU_NAME = "Slots"
        MENU_ITEMS(0) = "Slot 1 #" & "~y~" & PATH_FILE(1) & names(0)
        MENU_ITEMS(1) = "Slot 2 #" & "~y~" & PATH_FILE(2) & names(1)
        MENU_ITEMS(2) = "Slot 3 #" & "~y~" & PATH_FILE(3) & names(2)
        MENU_ITEMS(3) = "Slot 4 #" & "~y~" & PATH_FILE(4) & names(3)
        MENU_ITEMS(4) = "Slot 5 #" & "~y~" & PATH_FILE(5) & names(4)
        MENU_ITEMS(5) = "Slot 6 #" & "~y~" & PATH_FILE(6) & names(5)
        MENU_ITEMS(6) = "Slot 7 #" & "~y~" & PATH_FILE(7) & names(6)
        MENU_ITEMS(7) = "Slot 8 #" & "~y~" & PATH_FILE(8) & names(7)

    End Sub

End Module
