Imports System.IO
Imports System.Text

''' <summary>
''' Reads the help tips file (replay_helper.dat): an Int32 tip count, then per tip an Int32 byte
''' length and that many UTF-8 bytes, little-endian as BinaryReader reads them.
''' </summary>
Public Module WPL_Dictionary

    Public Class Item
        Public Name As Byte()
    End Class

    Public Class InfoSection
    End Class

    ''' <summary>
    ''' Reads the first count tips, or all of them for -1. A missing file gives Nothing. The format
    ''' has no sections, so sections is left as it is.
    ''' </summary>
    Public Sub readBinary(path As String, count As Integer, ByRef items() As Item, ByRef sections() As InfoSection)
        items = Nothing
        If Not File.Exists(path) Then Exit Sub
        Using r As New BinaryReader(File.OpenRead(path))
            Dim n As Integer = r.ReadInt32()
            If count >= 0 And count < n Then n = count
            ReDim items(n - 1)
            For i = 0 To n - 1
                items(i) = New Item With {.Name = r.ReadBytes(r.ReadInt32())}
            Next
        End Using
    End Sub

    Public Function BytesToString(bytes As Byte()) As String
        Return Encoding.UTF8.GetString(bytes)
    End Function

End Module
