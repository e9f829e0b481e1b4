' Stand-in for the game: it creates the kidnapping script as the script hook would, ticks it
' every Interval of game time, hands it key presses and drawing, takes the player's actions as
' typed commands, one a line, and prints what the player would see.
Public Module StandInGame

    Public Const Usage As String = "usage: car SEATS | bike | seat TYPE SEAT [required|group|dead] | ped TYPE X Y Z | key N | waypoint X Y Z | drive X Y Z | speed N | leave [PED] | walk X Y Z | wanted N | greyed 0|1 | arrested 0|1 | hurt PED | kill PED | wait SECONDS"

    Private Script As Kidnapping.KidnappingScript
    ' The car the player got in last
    Private Car As Vehicle

    Public Sub Main()
        Run(Console.In, Console.Out)
    End Sub

    ' Plays the commands until the input ends
    Public Sub Run(ByVal Input As IO.TextReader, ByVal Output As IO.TextWriter)
        Game.Out = Output
        World.Reset()
        Car = Nothing
        Script = New Kidnapping.KidnappingScript()
        Game.Print("You are " & World.Player.Character.ToString() & ", on foot at " & World.Player.Character.Position.ToString())
        Dim Line As String = Input.ReadLine()
        While (Line IsNot Nothing)
            If (Not Play(Line.Split(" "c, StringSplitOptions.RemoveEmptyEntries))) Then Output.WriteLine(Usage)
            Line = Input.ReadLine()
        End While
    End Sub

    ' Carries out one command; False when the line is not one
    Private Function Play(ByVal Words() As String) As Boolean
        If (Words.Length = 0) Then Return True
        ' Numbers past a million are no command's
        Dim N As New List(Of Single)
        Dim Number As Single
        For Each Word As String In Words.Skip(1)
            If (Single.TryParse(Word, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Number) AndAlso Math.Abs(Number) <= 1000000) Then N.Add(Number)
        Next
        Dim Flag As String = If(Words(0) = "seat" And Words.Length = 4, Words(Words.Length - 1), "")
        If (N.Count + If(Flag = "", 0, 1) <> Words.Length - 1 Or Not {"", "required", "group", "dead"}.Contains(Flag)) Then Return False

        Dim You As Ped = World.Player.Character
        Dim Place As Vector3 = If(N.Count >= 3, New Vector3(N(N.Count - 3), N(N.Count - 2), N(N.Count - 1)), You.Position)
        Dim Target As Ped = If(N.Count = 1 AndAlso N(0) >= 1 AndAlso N(0) <= World.Peds.Count, World.Peds(CInt(N(0)) - 1), Nothing)
        Select Case Words(0) & N.Count
            Case "car1", "bike0"
                If (N.Count = 1 AndAlso N(0) < 1) Then Return False
                Car = New Vehicle(If(N.Count = 1, CInt(N(0)), 1), N.Count = 1, You.Position)
                You.WarpIntoVehicle(Car, VehicleSeat.Driver)
                Game.Print("You drive a " & If(Car.Model.isCar, "car", "bike") & " with " & Car.PassengerSeats & " passenger seats")
            Case "seat2"
                If (Car Is Nothing OrElse Not Car.IsSeatFree(CType(N(1), VehicleSeat))) Then
                    Game.Print("No such free seat")
                    Return True
                End If
                Dim Sitter As New Ped(CType(N(0), PedType), Car.Position)
                Sitter.isRequiredForMission = (Flag = "required")
                Sitter.IsInGroup = (Flag = "group")
                If (Flag = "dead") Then Sitter.Health = -1
                Sitter.WarpIntoVehicle(Car, CType(N(1), VehicleSeat))
                Game.Print(Sitter.ToString() & " of type " & N(0) & " sits on seat " & N(1) & " " & Flag)
            Case "ped4"
                Game.Print(New Ped(CType(N(0), PedType), Place).ToString() & " of type " & N(0) & " stands at " & Place.ToString())
            Case "key1"
                ' A key counts as pressed only during the KeyDown event raised here, unlike a real
                ' key, which stays pressed for as long as the player holds it.
                Game.PressedKey = CInt(N(0))
                Script.DoKeyDown()
                Game.PressedKey = -1
            Case "waypoint3"
                Game.Waypoint = New Blip(Place)
                Game.Print("waypoint at " & Place.ToString())
            Case "drive3", "speed1"
                If (Not You.isSittingInVehicle()) Then
                    Game.Print("You are on foot")
                ElseIf (N.Count = 3) Then
                    You.CurrentVehicle.Position = Place
                    You.CurrentVehicle.Speed = 0
                    Game.Print("You stop at " & Place.ToString())
                Else
                    You.CurrentVehicle.Speed = N(0)
                    Game.Print("You drive at speed " & N(0))
                End If
            Case "leave0", "leave1"
                If (N.Count = 1 And Target Is Nothing) Then Return False
                If (N.Count = 1) Then You = Target
                You.LeaveVehicle()
                Game.Print(You.ToString() & " is on foot at " & You.Position.ToString())
            Case "walk3"
                If (You.isSittingInVehicle()) Then
                    Game.Print("Leave the vehicle first")
                Else
                    You.Position = Place
                    Game.Print("You walk to " & Place.ToString())
                End If
            Case "wanted1"
                World.Player.WantedLevel = CInt(N(0))
            Case "greyed1"
                World.Player.HasGreyedOutStars = (N(0) <> 0)
                Game.Print("greyed-out stars " & If(N(0) <> 0, "on", "off"))
            Case "arrested1"
                World.Player.IsBeingArrested = (N(0) <> 0)
                Game.Print(If(N(0) <> 0, "You are being arrested", "You are not being arrested"))
            Case "hurt1", "kill1"
                If (Target Is Nothing) Then Return False
                Target.DamagedBy = You
                Target.Health = If(Words(0) = "kill", -1, Target.Health - 50)
                Game.Print(Target.ToString() & If(Target.Health < 0, " is killed", " is hurt, health " & Target.Health))
            Case "wait1"
                ' Game time passes in steps of Interval: the world moves, the script ticks and draws
                For Passed As Integer = 0 To CInt(N(0) * 1000) - 1 Step Script.Interval
                    World.Advance(Script.Interval)
                    Script.DoTick()
                    Script.DoDraw()
                Next
            Case Else
                Return False
        End Select
        Return True
    End Function

End Module
