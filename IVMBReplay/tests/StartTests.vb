''' <summary>
''' Checks that a fresh host, after 30 waits, reports loading the default ini, prints "Reddiming 12"
''' and draws "IVMB Replay" on screen.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartLoadsSettingsTipsAndDrawsTheHudBar()
        Dim host = TestHost.Start()
        host.Line("wait 30")
        Assert.Contains("loading default ini", host.Output)
        Assert.Contains("Reddiming 12", host.Output)
        Assert.Contains("IVMB Replay", host.Screen())
    End Sub
End Class
