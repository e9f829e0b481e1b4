' Stand-in for the game's script hook: the small types and the enums. Only the numbers that
' the script uses matter; the names are the stand-in's own.
Public Structure Vector3

    Public X, Y, Z As Single

    Public Sub New(ByVal PosX As Single, ByVal PosY As Single, ByVal PosZ As Single)
        X = PosX
        Y = PosY
        Z = PosZ
    End Sub

    Public Function DistanceTo(ByVal Other As Vector3) As Single
        Return CSng(Math.Sqrt((X - Other.X) ^ 2 + (Y - Other.Y) ^ 2 + (Z - Other.Z) ^ 2))
    End Function

    Public Overrides Function ToString() As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.#}, {1:0.#}, {2:0.#})", X, Y, Z)
    End Function

End Structure

Public Class Model

    Public ReadOnly Property isCar As Boolean

    Public Sub New(ByVal Car As Boolean)
        isCar = Car
    End Sub

End Class

Public Class Font
    Public Property Color As System.Drawing.Color = System.Drawing.Color.White
End Class

Public Class Pickup
    ''' <summary>
    ''' This stub only prints the amount and place; unlike the game, no pickup appears in the world.
    ''' </summary>
    Public Shared Sub CreateMoneyPickup(ByVal Position As Vector3, ByVal Amount As Integer)
        Game.Print("money pickup of $" & Amount & " at " & Position.ToString())
    End Sub
End Class

Public Enum VehicleSeat
    None = -3
    Driver = -1
    RightFront = 0
    LeftRear = 1
    RightRear = 2
End Enum

Public Enum BlipDisplay
    Hidden = 0
End Enum

Public Enum BlipIcon
    HandsUp = 1
End Enum

Public Enum BlipColor
    White = 0
End Enum

Public Enum PedType
    Cop = 2
End Enum

Public Enum GameKey
    None = 0
End Enum
