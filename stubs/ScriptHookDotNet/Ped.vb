' Stand-in for the game's script hook: a ped and its tasks, and the base of the game objects,
' which the script compares with = and <> and tests with Exists.
Public MustInherit Class HandleObject

    Public Property Exists As Boolean = True

    ' Two objects are equal when they are the same one, or when neither exists
    Public Shared Operator =(ByVal A As HandleObject, ByVal B As HandleObject) As Boolean
        If (A Is Nothing OrElse Not A.Exists) Then Return (B Is Nothing OrElse Not B.Exists)
        Return (A Is B)
    End Operator

    Public Shared Operator <>(ByVal A As HandleObject, ByVal B As HandleObject) As Boolean
        Return Not (A = B)
    End Operator

End Class

Public Class Ped
    Inherits HandleObject

    Public ReadOnly Number As Integer
    Public Property PedType As PedType
    Public Property Model As Model = New Model(False)
    Public Property Health As Integer = 100
    Public Property Money As Integer
    Public Property Visible As Boolean = True
    Public Property isRequiredForMission As Boolean
    Public Property IsInGroup As Boolean
    Public Property BlockPermanentEvents As Boolean
    ' Who last hurt the ped; the stand-in game sets it
    Public Property DamagedBy As Ped
    Public ReadOnly Property Task As PedTasks
    Public Property CurrentVehicle As Vehicle
    Private Spot As Vector3

    Public Sub New(ByVal Type As PedType, ByVal Position As Vector3)
        World.Peds.Add(Me)
        Number = World.Peds.Count
        PedType = Type
        Spot = Position
        Task = New PedTasks(Me)
    End Sub

    ' A ped in a vehicle is where its vehicle is
    Public Property Position As Vector3
        Get
            If (CurrentVehicle IsNot Nothing) Then Return CurrentVehicle.Position
            Return Spot
        End Get
        Set(ByVal Value As Vector3)
            Spot = Value
        End Set
    End Property

    Public Function isSittingInVehicle() As Boolean
        Return (CurrentVehicle IsNot Nothing)
    End Function

    Public Function HasBeenDamagedBy(ByVal Attacker As Ped) As Boolean
        Return (DamagedBy IsNot Nothing AndAlso DamagedBy Is Attacker)
    End Function

    ' The stand-in world keeps every ped
    Public Sub NoLongerNeeded()
    End Sub

    ' A seat that is taken, or no seat, puts the ped on the first free passenger seat, if any
    Public Sub WarpIntoVehicle(ByVal Target As Vehicle, ByVal Seat As VehicleSeat)
        If (Not Target.IsSeatFree(Seat)) Then Seat = Target.GetFreePassengerSeat()
        If (Seat = VehicleSeat.None) Then Return
        LeaveVehicle()
        Target.Seats(Seat + 1) = Me
        CurrentVehicle = Target
    End Sub

    Public Sub LeaveVehicle()
        If (CurrentVehicle IsNot Nothing) Then
            Spot = CurrentVehicle.Position
            CurrentVehicle.Seats(Array.IndexOf(CurrentVehicle.Seats, Me)) = Nothing
            CurrentVehicle = Nothing
        End If
    End Sub

    ' One step of the ped's tasks: it gets out when told to leave or to run, then runs
    Friend Sub Move(ByVal Distance As Single)
        If (Task.Leaving Or Task.RunTarget.HasValue) Then LeaveVehicle()
        Task.Leaving = False
        If (Task.RunTarget.HasValue) Then
            Dim Target As Vector3 = Task.RunTarget.Value
            Dim Gap As Single = Spot.DistanceTo(Target)
            If (Gap <= Distance) Then
                Spot = Target
                Task.RunTarget = Nothing
            Else
                Spot = New Vector3(Spot.X + (Target.X - Spot.X) * Distance / Gap, Spot.Y + (Target.Y - Spot.Y) * Distance / Gap, Spot.Z + (Target.Z - Spot.Z) * Distance / Gap)
            End If
        End If
    End Sub

    Public Overrides Function ToString() As String
        Return "ped #" & Number
    End Function

End Class

Public Class PedTasks

    Private ReadOnly Owner As Ped
    Private LastTask As String
    Friend Leaving As Boolean
    Friend RunTarget As Vector3?
    Public Property AlwaysKeepTask As Boolean

    Public Sub New(ByVal Walker As Ped)
        Owner = Walker
    End Sub

    ' Prints a task, once while it is given again and again
    Private Sub Print(ByVal Text As String)
        If (Text <> LastTask) Then Game.Print(Owner.ToString() & " " & Text)
        LastTask = Text
    End Sub

    Public Sub ClearAll()
        RunTarget = Nothing
    End Sub

    Public Sub FleeFromChar(ByVal Threat As Ped)
        Print("flees from " & Threat.ToString())
    End Sub

    Public Sub LeaveVehicleImmediately(ByVal Vehicle As Vehicle)
        Leaving = True
        Print("leaves the vehicle")
    End Sub

    Public Sub RunTo(ByVal Target As Vector3)
        RunTarget = Target
        Print("runs to " & Target.ToString())
    End Sub

    Public Sub TurnTo(ByVal Target As Ped)
        Print("turns to " & Target.ToString())
    End Sub

    Public Sub UseMobilePhone()
        Print("uses a mobile phone")
    End Sub

End Class
