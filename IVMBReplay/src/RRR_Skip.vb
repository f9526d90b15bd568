' skipIt returns at once unless SHOULD_SKIP holds True at index ID; an ID outside the collection
' throws.
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Module RRR_Skip

    ''''''''''''''''''''''''''''''''
    ' Skipping solid object system
    ''''''''''''''''''''''''''''''''
    Sub skipIt(ByVal ID As Integer, ByVal target As Integer)

        If (SHOULD_SKIP.Item(ID) = False) Then Exit Sub


    End Sub



End Module
