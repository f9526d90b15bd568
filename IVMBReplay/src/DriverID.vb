''' <summary>
''' Identifies the player as -1 and six drivers as zero through five.
''' </summary>
Public Enum DriverID
    Player = -1
    DriverOne
    DriverTwo
    DriverThree
    DriverFour
    DriverFive
    DriverSix
End Enum
