' Stand-in for the game's script hook: the world as plain state. Time passes in Advance, where
' peds told to leave their vehicle get out and peds told to run move at a running pace.
Public Class World

    Public Shared Player As Player
    Public Shared ReadOnly Peds As New List(Of Ped)

    ' Units a running ped covers in a second
    Private Const RunningPace As Single = 6.0F

    ' A new world at game time 0, with the player on foot at the origin
    Public Shared Sub Reset()
        Game.GameTime = 0
        Game.Waypoint = Nothing
        Peds.Clear()
        Blip.Count = 0
        Player = New Player(New Ped(CType(0, PedType), New Vector3(0, 0, 0)))
    End Sub

    Public Shared Sub Advance(ByVal Duration As Integer)
        Game.GameTime += Duration
        For Each Walker As Ped In Peds
            Walker.Move(Duration / 1000.0F * RunningPace)
        Next
    End Sub

    Public Shared Function CreatePed(ByVal Look As Model, ByVal Position As Vector3) As Ped
        Dim Created As New Ped(CType(0, PedType), Position)
        Created.Model = Look
        Game.Print(Created.ToString() & " appears at " & Position.ToString())
        Return Created
    End Function

    Public Shared Function GetPeds(ByVal Position As Vector3, ByVal Radius As Single) As Ped()
        Return Peds.Where(Function(Near) Near.Position.DistanceTo(Position) <= Radius).ToArray()
    End Function

    ' The stand-in's streets have no names: a street is named by its place
    Public Shared Function GetStreetName(ByVal Position As Vector3) As String
        Return "the street at " & Position.ToString()
    End Function

    ' The stand-in's ground is wherever a thing stands
    Public Shared Function GetGroundPosition(ByVal Position As Vector3) As Vector3
        Return Position
    End Function

End Class
