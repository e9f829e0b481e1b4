' Stand-in for the game's script hook: a vehicle and its seats.
Public Class Vehicle
    Inherits HandleObject

    ' The driver first, then the passengers
    Friend ReadOnly Seats() As Ped
    Public ReadOnly Property Model As Model
    Public Property Position As Vector3
    Public Property Speed As Single
    Public Property Health As Integer = 1000
    Public Property IsUpright As Boolean = True

    ''' <summary>
    ''' Unlike a game vehicle, whose seats and kind come from its model, this stub takes both as
    ''' arguments.
    ''' </summary>
    Public Sub New(ByVal Passengers As Integer, ByVal IsCar As Boolean, ByVal Place As Vector3)
        ReDim Seats(Passengers)
        Model = New Model(IsCar)
        Position = Place
    End Sub

    Public ReadOnly Property PassengerSeats As Integer
        Get
            Return Seats.Length - 1
        End Get
    End Property

    Public Function GetPedOnSeat(ByVal Seat As VehicleSeat) As Ped
        If (Seat < VehicleSeat.Driver Or Seat >= PassengerSeats) Then Return Nothing
        Return Seats(Seat + 1)
    End Function

    Public Function IsSeatFree(ByVal Seat As VehicleSeat) As Boolean
        Return (Seat >= VehicleSeat.Driver And Seat < PassengerSeats AndAlso Seats(Seat + 1) Is Nothing)
    End Function

    ' VehicleSeat.None when every passenger seat is taken
    Public Function GetFreePassengerSeat() As VehicleSeat
        For Seat As Integer = 0 To PassengerSeats - 1
            If (Seats(Seat + 1) Is Nothing) Then Return CType(Seat, VehicleSeat)
        Next
        Return VehicleSeat.None
    End Function

End Class
