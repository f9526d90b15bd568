' Keeps race results in memory and stores them in hscores.dat under the game's scripts folder
' through SettingsFile. exportScores appends each finished result in recordedScores as a numbered
' HIGH_SCORE_n section. It also adds n to comma-separated index lists keyed by track and by
' vehicle. importScores reads one of those index lists (by track, by vehicle or by a matched class
' key) and resizes GlobalScore to the number of indices before filling it section by section.
' getScoreText then turns one loaded entry into menu text lines.
Imports GTA

Imports System
Imports System.IO
Imports System.IO.MemoryStream
Imports System.IO.BinaryReader
Imports System.Collections.Generic

Module R3_Scores
    ''' <summary>
    ''' Built with 10 as the upper bound, so it starts with 11 empty entries; importScores clears
    ''' and refills it.
    ''' </summary>
    Public GlobalScore As ScoreList = New ScoreList(10)
    ''' <summary>
    ''' True only while ScoreList.ReNew or ScoreList.clear is replacing Items.
    ''' </summary>
    Public CLEARING_SCORE As Boolean = False

    ''' <summary>
    ''' Parses a comma list into integers and drops non-numeric pieces: "1,2,x" gives [1, 2], "7"
    ''' gives [7], and "" gives an empty list.
    ''' </summary>
    Function getSplitItems(ByVal items As String) As List(Of Integer)

        Dim RETURN_LIST As List(Of Integer) = New List(Of Integer)
        ' The "," prefix written by exportScores leaves an empty first piece, which IsNumeric
        ' rejects: ",3,5" gives [3, 5].
        If items.Contains(",") Then
            Dim pieces As String() = items.Split(",")
            If pieces.Length > 0 Then
                Dim d As Integer = 0

                While d <= pieces.Length - 1

                    If IsNumeric(pieces(d)) = True Then
                        RETURN_LIST.Add(Integer.Parse(pieces(d)))
                    End If

                    d += 1
                End While

            End If
        Else
            If IsNumeric(items) = True Then
                RETURN_LIST.Add(Integer.Parse(items))
            End If
        End If

        Return RETURN_LIST
    End Function
    ''' <summary>
    ''' Fixed-size array of entries; the ready flag is False only while Items is being rebuilt.
    ''' </summary>
    Public Class ScoreList
        Public Items As HighScoreData()
        Public isReady As Boolean
        ''' <summary>
        ''' Fills the shared disclaimer lines with one entry's details, or leaves them empty when ID
        ''' is past the end of Items.
        ''' </summary>
        Public Sub getScoreText(ByVal ID As Integer)

            RRR_FileData.TXT_DISPLAIMER_LINES.Clear()
            If Items.Length > ID Then
                Dim s As HighScoreData = Items(ID)
                GTAMenu.LONG_BACK = True
                ' ScoreTime is in milliseconds: 83500 / 1000 = 83.5, and CInt rounds half to even,
                ' giving 84 s, which prints as 00:01:24.
                Dim iTime As TimeSpan = New TimeSpan(0, 0, 0, CInt(s.ScoreTime / 1000))
                RRR_FileData.TXT_DISPLAIMER_LINES.Add("~y~" & iTime.ToString())
                RRR_FileData.TXT_DISPLAIMER_LINES.Add("~n~")
                RRR_FileData.TXT_DISPLAIMER_LINES.Add("~w~Vehicle: " & "~g~" & s.Car & " | " & s.HP & " HP")

                ' ScoreDate holds the seconds since 1 January 1970 (UTC) at which the result was set.
                Dim tDate As Date = New Date(1970, 1, 1).AddSeconds(s.ScoreDate)


                ' The ~y~, ~w~, ~g~ and ~n~ tokens are inline colour and newline codes in the
                ' game's text display.
                RRR_FileData.TXT_DISPLAIMER_LINES.Add("~w~Name: " & s.DriverName)
                RRR_FileData.TXT_DISPLAIMER_LINES.Add("~w~Date: " & "~g~" & tDate.ToString())
                RRR_FileData.TXT_DISPLAIMER_LINES.Add("~w~Track: " & s.Track)
            End If
        End Sub

        ''' <summary>
        ''' numItems is the upper bound, not the count: ReNew(2) makes 3 entries and ReNew(-1) makes
        ''' an empty array. Every slot gets a blank entry so later reads never meet Nothing.
        ''' </summary>
        Public Sub ReNew(ByVal numItems As Integer)
            isReady = False
            CLEARING_SCORE = True
            ReDim Items(numItems)
            Dim i As Integer = 0
            While i <= Items.Length - 1
                Items(i) = New HighScoreData
                i += 1
            End While
            CLEARING_SCORE = False
            isReady = True
        End Sub

        ''' <summary>
        ''' Same sizing rule as ReNew, but without touching CLEARING_SCORE.
        ''' </summary>
        Sub New(ByVal numItems As Integer)
            isReady = False
            ReDim Items(numItems)
            Dim i As Integer = 0
            While i <= Items.Length - 1
                Items(i) = New HighScoreData
                i += 1
            End While
            isReady = True
        End Sub

        ''' <summary>
        ''' Leaves a single Nothing slot and keeps isReady False until ReNew runs.
        ''' </summary>
        Public Sub clear()
            isReady = False
            CLEARING_SCORE = True
            ReDim Items(0)
            CLEARING_SCORE = False
        End Sub


        ''' <summary>
        ''' id must be below Items.Length, otherwise the array access throws; the slot gets a fresh
        ''' entry rather than editing the old one.
        ''' </summary>
        Public Sub addScore(ByVal id As Integer, ByVal dName As String, ByVal sDate As Integer, ByVal sTime As Integer, ByVal sCar As String, ByVal sTrack As Integer, ByVal sHP As Single)
            Items(id) = New HighScoreData
            With Items(id)
                .DriverName = dName
                .Car = sCar
                .ScoreDate = sDate
                .ScoreTime = sTime
                .HP = sHP
                .Track = sTrack
            End With
        End Sub
        Public Class HighScoreData
            Public DriverName As String
            Public ScoreDate As Integer
            Public ScoreTime As Integer
            Public Car As String
            Public Track As Integer
            Public HP As Single
        End Class
    End Class

    ''' <summary>
    ''' Does nothing unless hscores.dat already exists; the file is never created here.
    ''' </summary>
    Sub exportScores()
        Dim iniFile As SettingsFile = Nothing
        If System.IO.File.Exists(Game.InstallFolder & "\scripts\mbreplay\scores\hscores.dat") = False Then
            Return
        End If

        iniFile = SettingsFile.Open(Game.InstallFolder & "\scripts\mbreplay\scores\hscores.dat")
        Game.Console.Print("saving: \scripts\mbreplay\scores\hscores.dat")

        iniFile.Load()


        Dim currIndex = 0
        ' currIndex counts every entry, skipped ones included, so section numbers follow list
        ' positions.
        For Each s As ScoreList.HighScoreData In recordedScores.Items
            Game.Console.Print("Driver : " & s.DriverName)
            If s.DriverName <> "" And s.ScoreTime > 0 Then

                ' The new section number is the file's section count minus 4 plus the list
                ' position. For example, 7 sections and position 2 give HIGH_SCORE_5. The
                ' subtraction assumes exactly four sections in the file are not HIGH_SCORE_n.
                Dim numCats As Integer = iniFile.GetCategoryNames.Length - 4
                Game.Console.Print("Categories: " & numCats + currIndex)

                ' Appending "," and the number turns "" into ",5" and ",3" into ",3,5". The
                ' parsing in importScores drops the empty first piece.
                Dim sTrack As String = iniFile.GetValueString(Convert.ToString(s.Track), "BY_TRACK", "") & "," & numCats + currIndex
                iniFile.SetValue(Convert.ToString(s.Track), "BY_TRACK", sTrack)
                iniFile.SetValue(s.Car, "BY_VEHICLE", iniFile.GetValueString(s.Car, "BY_VEHICLE", "") & "," & numCats + currIndex)
                iniFile.SetValue("NAME", "HIGH_SCORE_" & numCats + currIndex, s.DriverName)
                iniFile.SetValue("CAR", "HIGH_SCORE_" & numCats + currIndex, s.Car)
                iniFile.SetValue("TRACK", "HIGH_SCORE_" & numCats + currIndex, s.Track)
                iniFile.SetValue("HP", "HIGH_SCORE_" & numCats + currIndex, s.HP)
                iniFile.SetValue("DATE", "HIGH_SCORE_" & numCats + currIndex, s.ScoreDate)
                iniFile.SetValue("BEST", "HIGH_SCORE_" & numCats + currIndex, s.ScoreTime)

            End If
            currIndex += 1
        Next
        ' Saves only once, after every section and index list is written.
        iniFile.Save()
        iniFile.Dispose()
    End Sub
    ''' <summary>
    ''' For type 2 the search string is a number that is scaled by 1000 and matched against numeric
    ''' BY_CLASS keys; any other type leaves the list empty.
    ''' </summary>
    Sub importScores(ByVal scoreType As Integer, ByVal scoreSearchString As String) 'type 0 is track 1 is car 2 is class
        Dim iniFile As SettingsFile = Nothing
        Game.Console.Print("Searching for : " & scoreSearchString)
        If System.IO.File.Exists(Game.InstallFolder & "\scripts\mbreplay\scores\hscores.dat") Then

            iniFile = SettingsFile.Open(Game.InstallFolder & "\scripts\mbreplay\scores\hscores.dat")
            Game.Console.Print("loading: \scripts\mbreplay\scores\hscores.dat")
            iniFile.Load()
            Dim scoreKeysList As List(Of Integer) = New List(Of Integer)

            Dim currentScores As String = ""
            If scoreType = 0 Then 'track
                currentScores = iniFile.GetValueString(scoreSearchString, "BY_TRACK", "")

            ElseIf scoreType = 1 Then 'car
                currentScores = iniFile.GetValueString(scoreSearchString, "BY_VEHICLE", "")

            ElseIf scoreType = 2 Then 'class
                Dim classList As String() = iniFile.GetValueNames("BY_CLASS")
                Dim gettingClass As String = ""
                For Each classItem In classList

                    If IsNumeric(classItem) AndAlso IsNumeric(scoreSearchString) Then
                        ' The key matches when it lies within 100 of search × 1000: "1.5" targets
                        ' 1500, so key "1450" matches and "1650" does not. If several keys match,
                        ' the last one in the list wins.
                        If Math.Abs(Single.Parse(classItem) - Single.Parse(scoreSearchString) * 1000) < 100 Then
                            gettingClass = classItem
                        End If

                        Game.Console.Print("Got : " & Single.Parse(classItem) & " found " & Single.Parse(scoreSearchString) * 1000)
                    End If
                Next
                If gettingClass <> "" Then
                    currentScores = iniFile.GetValueString(gettingClass, "BY_CLASS", "")
                End If
            End If

            Game.Console.Print("Searching with : " & scoreSearchString)
            Game.Console.Print("Got " & currentScores)
            ' Same parsing as getSplitItems: only numeric pieces become section numbers.
            If currentScores.Contains(",") Then
                Dim pieces As String() = currentScores.Split(",")
                If pieces.Length > 0 Then
                    Dim d As Integer = 0

                    While d <= pieces.Length - 1

                        If IsNumeric(pieces(d)) = True Then
                            scoreKeysList.Add(Integer.Parse(pieces(d)))
                        End If

                        d += 1
                    End While
                End If
            Else

                If IsNumeric(currentScores) Then
                    scoreKeysList.Add(Integer.Parse(currentScores))
                End If
            End If
            If Not GlobalScore Is Nothing Then
                GlobalScore.clear()
            End If
            Game.Console.Print("Renewing list with " & scoreKeysList.Count)
            ' Count − 1 because ReNew takes an upper bound. With no indices this is ReNew(−1),
            ' which leaves Items empty and skips the loading loop.
            GlobalScore.ReNew(scoreKeysList.Count - 1)
            Dim loadID = 0
            For Each s In scoreKeysList

                ' Indices are stored in file order, so loadID places each section at its position
                ' in the index list. Missing keys fall back to the given defaults.
                GlobalScore.addScore(loadID, iniFile.GetValueString("NAME", "HIGH_SCORE_" & s, ""), iniFile.GetValueInteger("DATE", "HIGH_SCORE_" & s, 0), iniFile.GetValueInteger("BEST", "HIGH_SCORE_" & s, 0), iniFile.GetValueString("CAR", "HIGH_SCORE_" & s, 0), iniFile.GetValueInteger("TRACK", "HIGH_SCORE_" & s, 0), iniFile.GetValueFloat("HP", "HIGH_SCORE_" & s, 0))
                loadID += 1
            Next


            Game.Console.Print("Loaded : " & GlobalScore.Items.Length)
            For Each s As ScoreList.HighScoreData In GlobalScore.Items
                Game.Console.Print("Car: " & s.Car)
                Game.Console.Print("Date: " & s.ScoreDate)
                Game.Console.Print("Time: " & s.ScoreTime)
                Game.Console.Print("Name: " & s.DriverName)
                Game.Console.Print("Track: " & s.Track)
                Game.Console.Print("HP: " & s.HP)
            Next

            ' The file is only read here, so it is closed without saving.
            iniFile.Dispose()
        End If
    End Sub
End Module
