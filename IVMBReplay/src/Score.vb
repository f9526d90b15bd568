''' <summary>
''' Race standing of one recorded line: laps per driver (by driver ID), the current point, the
''' highest point reached (stats(0)) and who reached it.
''' </summary>
Public Class Score
    Public Laps() As Integer = New Integer(24) {}
    Public Pos As Integer
    Public stats() As Integer = New Integer(0) {}
    Public Winning As DriverID
End Class
