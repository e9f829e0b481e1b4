' Stand-in for the game's script hook: the player, whose wanted level, greyed-out stars and
' arrest the stand-in game sets.
Public Class Player

    Public ReadOnly Property Character As Ped
    Public ReadOnly Property Index As Integer = 0
    Public Property CanControlCharacter As Boolean = True
    Public HasGreyedOutStars, IsBeingArrested As Boolean
    Private Stars As Integer

    Public Sub New(ByVal Body As Ped)
        Character = Body
    End Sub

    Public Property WantedLevel As Integer
        Get
            Return Stars
        End Get
        Set(ByVal Value As Integer)
            If (Value <> Stars) Then Game.Print("wanted level " & Value)
            Stars = Value
        End Set
    End Property

End Class
