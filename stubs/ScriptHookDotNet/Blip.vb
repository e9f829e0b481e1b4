' Stand-in for the game's script hook: a mark on the radar, at a point or on a ped.
Public Class Blip
    Inherits HandleObject

    Friend Shared Count As Integer
    Private ReadOnly Number As Integer
    Private ReadOnly Spot As Vector3
    Private ReadOnly Owner As Ped
    Private Shown As BlipDisplay = CType(-1, BlipDisplay)
    Private Mark As BlipIcon
    Public Property Color As BlipColor

    ' The stand-in game makes the waypoint this way; the script adds blips with AddBlip
    Public Sub New(ByVal Position As Vector3, Optional ByVal Target As Ped = Nothing)
        Spot = Position
        Owner = Target
        Count += 1
        Number = Count
    End Sub

    Public Shared Function AddBlip(ByVal Position As Vector3) As Blip
        Dim Added As New Blip(Position)
        Game.Print(Added.ToString() & " added at " & Position.ToString())
        Return Added
    End Function

    Public Shared Function AddBlip(ByVal Target As Ped) As Blip
        Dim Added As New Blip(Target.Position, Target)
        Game.Print(Added.ToString() & " added on " & Target.ToString())
        Return Added
    End Function

    ' A blip on a ped follows it
    Public ReadOnly Property Position As Vector3
        Get
            If (Owner IsNot Nothing) Then Return Owner.Position
            Return Spot
        End Get
    End Property

    Public Property Display As BlipDisplay
        Get
            Return Shown
        End Get
        Set(ByVal Value As BlipDisplay)
            If (Value <> Shown) Then Game.Print(ToString() & If(Value = BlipDisplay.Hidden, " hidden", " shown"))
            Shown = Value
        End Set
    End Property

    Public Property Icon As BlipIcon
        Get
            Return Mark
        End Get
        Set(ByVal Value As BlipIcon)
            If (Value <> Mark) Then Game.Print(ToString() & " icon " & Value.ToString())
            Mark = Value
        End Set
    End Property

    Public Sub Delete()
        Exists = False
        Game.Print(ToString() & " deleted")
    End Sub

    Public Overrides Function ToString() As String
        Return "blip #" & Number
    End Function

End Class
