' Draws the shared menu and its hint line on every tick.
Imports GTA

Public Class GtaMenuNew
    Inherits Script

    Private Sub GtaMenuNew_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Tick
        GTAMenu.drawSimpleMenuSystemFull()
        GTAMenu.drawSimpleHint()
    End Sub

End Class
