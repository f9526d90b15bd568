' Keeps a list of model names loaded from models.dat under the game's install folder and shows it
' as the rows of a menu, one name per row.
Imports GTA, GTA.Math, System.Drawing, System.Windows.Forms

Module ModelsMenu

    ''' <summary>
    ''' Holds one entry per line of models.dat, in file order, as filled by loadModels.
    ''' </summary>
    Public MODELS_LIST As New List(Of String)

    Public Sub drawModelsMenu()


        ' Only wheel navigation is handled here; a click on a row does nothing in this method.
        If Not Game.Mouse.isButtonDown(MouseButtons.Left) = True Then
            ismouseDOwn = False
            If getMouseWheel() < 0 And Not isWheel Then
                If (GTA_MENU_ITEM - 1) >= 0 Then
                    GTA_MENU_ITEM = GTA_MENU_ITEM - 1
                End If
                MENU_SLOT_INJECTING = True
            ElseIf getMouseWheel() > 0 And Not isWheel Then
                If (GTA_MENU_ITEM + 1) < MENU_CURRENT_TOTAL_ITEMS Then
                    GTA_MENU_ITEM = GTA_MENU_ITEM + 1
                End If
                MENU_SLOT_INJECTING = True
            End If
            isWheel = False
        End If

        ' Only names that fit in MENU_ITEMS are copied. Rows past the end of the list keep
        ' whatever text they already had.
        If MODELS_LIST.Count > 0 Then
            For i As Integer = 0 To MODELS_LIST.Count - 1
                If i < MENU_ITEMS.Length Then
                    MENU_ITEMS(i) = MODELS_LIST.Item(i)
                End If
            Next
        End If

    End Sub

    Public Sub loadModels()
        If System.IO.File.Exists(Game.InstallFolder + "\scripts\mbreplay\models\models.dat") Then
            ' The list is cleared only when the file exists, so a missing file keeps the names
            ' loaded earlier, and an empty file leaves the list empty.
            MODELS_LIST.Clear()
            Dim allLines As String() = System.IO.File.ReadAllLines(Game.InstallFolder + "\scripts\mbreplay\models\models.dat")
            If allLines.Length > 0 Then
                For L As Integer = 0 To allLines.Length - 1
                    MODELS_LIST.Add(allLines(L))
                ' Every line, blank ones included, is added to the list and echoed to the game
                ' console.
                Game.Console.Print("Reloading models " + allLines(L))

                Next
            End If
        Else
            Game.Console.Print("Models list doesn't exist")
            Game.Console.Print(Game.InstallFolder + "\scripts\mbreplay\models\models.dat")
        End If
    End Sub


End Module
