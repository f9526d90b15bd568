''' <summary>
''' The pedals of one recorded point: gas, brake and handbrake.
''' </summary>
Public Class PEDALS
    Public Gas As Single
    Public Break As Single
    Public HandBreak As Single

    Public Sub New(ByVal gas As Single, ByVal brake As Single, ByVal handbrake As Single)
        Me.Gas = gas
        Me.Break = brake
        Me.HandBreak = handbrake
    End Sub

    Public Sub setGas(ByVal val As Single)
        Gas = val
    End Sub

    Public Sub setBreak(ByVal val As Single)
        Break = val
    End Sub
End Class
