' Runs an in-game kidnapping mini-mission on a timer. A game key pressed while driving seizes an
' eligible passenger, and a tick every 2 s then drives the rest through a numbered conversation
' stage that sets the exchange point from the map waypoint, the ransom and the raise time. After
' that, Game.GameTime is compared with ExchangeTime to show warnings, spawn the loved one and run
' the hand-over. The fields IsKidnapping, IsExchangeBeingMade and ExchangeIsCompleted decide
' whether the captive is held, being handed over or released, while KidnappedIsInHideOut and
' HasToLeaveHideOutArea govern the three hideouts. Dialogue only stores text and an expiry time,
' which the per-frame drawing handler reads.
Imports GTA

Public Class KidnappingScript
    Inherits Script

    ''' <summary>
    ''' Read only in the constructor; every tunable below is copied out of it once, so edits to the
    ''' file take effect on the next script start.
    ''' </summary>
    Private Ini As INIFile
    ''' <summary>
    ''' When 1, the two help texts at conversation stages 26 and 30 are shown.
    ''' </summary>
    Private DisplayHelp As Integer
    ''' <summary>
    ''' When 1, the conversation jumps over stages (2 to 6, 6 to 12, 17 to 20, 21 to 26).
    ''' </summary>
    Private CutTheChat As Integer
    ''' <summary>
    ''' Divided by 3 and compared with a draw of 1 to 99, once for each nearby cop on each tick.
    ''' </summary>
    Private ChancePedScream As Integer
    ''' <summary>
    ''' Forced on a scream, but only if the current level is lower. Set outright on an ambush.
    ''' </summary>
    Private WantedStars As Integer
    ''' <summary>
    ''' Number of hourly warnings shown before ExchangeTime, counting down to 1.
    ''' </summary>
    Private DisplayWarningSince As Integer
    ''' <summary>
    ''' When 1, any wanted level makes the captive scream as soon as a cop is near, whatever the
    ''' random draw.
    ''' </summary>
    Private ScreamIfWanted As Integer
    ''' <summary>
    ''' Hours past ExchangeTime that the loved one keeps waiting. It is also the number of countdown
    ''' messages after ExchangeTime.
    ''' </summary>
    Private LovedOneBelief As Integer
    ''' <summary>
    ''' Also the step that the raise time is rounded to, so a zero would make that rounding divide
    ''' by zero.
    ''' </summary>
    Private MinRaiseTime As Integer
    Private MaxRaiseTime As Integer
    ''' <summary>
    ''' A draw of 1 to 100 must fall below this value, so 25 gives a 24% chance of an ambush.
    ''' </summary>
    Private ChanceAmbush As Integer
    ''' <summary>
    ''' Bounds are inclusive and in thousands of dollars; the ransom is multiplied by 1000 after it
    ''' is shown.
    ''' </summary>
    Private MinRansom As Integer
    Private MaxRansom As Integer

    ''' <summary>
    ''' Scratch reference that CheckPed points at whichever seat it is inspecting.
    ''' </summary>
    Private p As Ped
    Private v As Vehicle
    ''' <summary>
    ''' KidnapPed is the captive from the key press until release. LovedOnePed exists only from
    ''' shortly before ExchangeTime.
    ''' </summary>
    Private KidnapPed, LovedOnePed As Ped
    ''' <summary>
    ''' ExchangePoint first marks the waypoint position and is later replaced by a blip attached to
    ''' LovedOnePed.
    ''' </summary>
    Private ExchangePoint, HideOutPoint1 As Blip
    Private HideOutPoint2, HideOutPoint3 As Blip
    Private IsKidnapping, IsExchangeBeingMade As Boolean
    ''' <summary>
    ''' Ransom holds dollars after stage 17. StartConversationStage is 0 when the chat is finished
    ''' and positive while it runs; branches set it to -1 to end the chat, because the tick adds one
    ''' afterwards.
    ''' </summary>
    Private Ransom, StartConversationStage As Integer
    ''' <summary>
    ''' ExchangeTime is in Game.GameTime milliseconds. Hours stays 0 until stage 21, which keeps
    ''' every exchange timer off until then.
    ''' </summary>
    Private ExchangeTime, Hours As Integer
    Private HasCreatedLovedOnePed, LovedOneIsDead As Boolean
    Private TextToDisplay1, TextToDisplay2, Msg As String
    ''' <summary>
    ''' Game.GameTime value until which the two chat lines stay on screen.
    ''' </summary>
    Private TimeStamp As Integer
    Private Ambush As Boolean
    Private rect As System.Drawing.RectangleF
    Private Rnd As Random

    Private LovedOneIsABum, ExchangeIsCompleted, KidnappedIsInHideOut As Boolean
    Private KidnapModel As Model
    ''' <summary>
    ''' Latch that is set on any tick spent stopped at a hideout and cleared once the player is
    ''' away, so each stop does one action.
    ''' </summary>
    Private HasToLeaveHideOutArea As Boolean
    ''' <summary>
    ''' Reset at each kidnapping start, so the scream for police happens at most once per
    ''' kidnapping.
    ''' </summary>
    Private NeverCalledPolice As Boolean
    Private screenFont As Font

    ' The start of the script, which the hook creates: settings from Kidnapping.ini beside the script
    Public Sub New()
        ' The settings file is looked up in the folder of the assembly that contains this class,
        ' not in the working directory.
        Ini = New INIFile(IO.Path.Combine(IO.Path.GetDirectoryName(GetType(KidnappingScript).Assembly.Location), "Kidnapping.ini"))
        DisplayHelp = Ini.GetValue("Settings", "DisplayHelp")
        CutTheChat = Ini.GetValue("Settings", "CutTheChat")
        ChancePedScream = Ini.GetValue("Settings", "ChancePedScream")
        WantedStars = Ini.GetValue("Settings", "WantedStars")
        DisplayWarningSince = Ini.GetValue("Settings", "DisplayWarningSince")
        ScreamIfWanted = Ini.GetValue("Settings", "ScreamIfWanted")
        LovedOneBelief = Ini.GetValue("Settings", "LovedOneBelief")
        MinRaiseTime = Ini.GetValue("Settings", "MinRaiseTime")
        MaxRaiseTime = Ini.GetValue("Settings", "MaxRaiseTime")
        ChanceAmbush = Ini.GetValue("Settings", "ChanceAmbush")
        MinRansom = Ini.GetValue("Settings", "MinRansom")
        MaxRansom = Ini.GetValue("Settings", "MaxRansom")

        Rnd = New Random()
        screenFont = New Font()
        ' Screen box for the two chat lines, in the units that DrawText uses with this rectangle.
        rect = New System.Drawing.RectangleF(100.0F, 600.0F, 1000.0F, 100.0F)
        ' The tick's windows are 2.1 s wide, so it runs every 2 s of game time
        Interval = 2000

        ' These three hideout positions are repeated literally in the tick for the arrival check
        ' and the placement, so moving one means changing every copy.
        HideOutPoint1 = HideOutBlip(New Vector3(-476.0F, 1749.0F, 9.0F))
        HideOutPoint2 = HideOutBlip(New Vector3(-1285.7F, -604.2F, 2.4F))
        HideOutPoint3 = HideOutBlip(New Vector3(1454.0F, -316.5F, 14.4F))

        AddHandler Tick, AddressOf Kidnapping_Tick
        AddHandler KeyDown, AddressOf Kidnapping_KeyDown
        AddHandler PerFrameDrawing, AddressOf Kidnapping_PerFrameDrawing
    End Sub

    'A function that makes a hideout's "Hands Up" blip, hidden until a kidnapping
    Private Function HideOutBlip(ByVal Position As Vector3) As Blip
        ' Assigning to the function name sets the return value, so the icon and display settings
        ' act on the blip that is returned.
        HideOutBlip = Blip.AddBlip(Position)
        HideOutBlip.Icon = BlipIcon.HandsUp
        HideOutBlip.Display = CType(0, BlipDisplay)
    End Function

    'A sub that draws the chat lines on the screen until they expire
    Private Sub Kidnapping_PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs)
        ' A later DisplayConversation overwrites both lines and the expiry, so the newest line
        ' replaces the old one at once rather than queueing.
        If (Game.GameTime < TimeStamp) Then
            e.Graphics.DrawText(TextToDisplay1 & vbCrLf & TextToDisplay2, rect, screenFont)
        End If
    End Sub

    'A function that selects a random relationship between the kidnapped and the loved one
    Private Function LovedOneName() As String
        Dim LovedOneType As Integer
        ' Next(1, 100) yields 1 to 99, so Mom gets 32 values (1–32), Dad 34 (33–66) and Honey 33
        ' (67–99).
        LovedOneType = Rnd.Next(1, 100)

        If (LovedOneType < 33) Then
            LovedOneName = "Mom"
        ElseIf (LovedOneType < 67) Then
            LovedOneName = "Dad"
        Else
            LovedOneName = "Honey"
        End If

    End Function

    'A sub that displays a menacing text on the screen
    Private Sub DisplayConversation(ByVal FirstLine As String, ByVal SecondLine As String, ByVal Duration As Integer, ByVal Clr As System.Drawing.Color)

        ' The colour goes on the single shared font. The script passes White for the kidnapper's
        ' lines and SteelBlue for the captive's, and a new line recolours the whole text.
        TimeStamp = Game.GameTime + Duration
        screenFont.Color = Clr
        TextToDisplay1 = FirstLine
        TextToDisplay2 = SecondLine

    End Sub

    'A function that selects a random curse to use with the player in the classical way
    Private Function GetCurse() As String
        Dim Curse As Integer
        ' Next(1, 7) yields 1 to 6, so the final Else only ever takes the value 6.
        Curse = Rnd.Next(1, 7)

        If (Curse = 1) Then
            GetCurse = "a stupid face"
        ElseIf (Curse = 2) Then
            GetCurse = "a moron"
        ElseIf (Curse = 3) Then
            GetCurse = "a bag of shit"
        ElseIf (Curse = 4) Then
            GetCurse = "a shithole"
        ElseIf (Curse = 5) Then
            GetCurse = "a retard"
        Else
            GetCurse = "an idiot"
        End If

    End Function

    ' The tick of the script
    Private Sub Kidnapping_Tick(ByVal sender As Object, ByVal e As EventArgs)
        Dim NearbyPed As Ped, NearbyPeds As Ped()

        ' Check if is still alive
        If (KidnapPed = Nothing) Then
            IsKidnapping = False
        End If

        ' This check is skipped during the exchange, when the captive is out on foot and running
        ' to the loved one.
        If (Exists(KidnapPed) And Not IsExchangeBeingMade) Then
            If (Exists(KidnapPed.CurrentVehicle)) Then

                ' Anyone but the player driving the captive's vehicle ends the kidnapping.
                If (KidnapPed.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) <> Nothing And KidnapPed.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) <> Player.Character) Then
                    IsKidnapping = False
                End If

            End If
        End If

        ' A player on foot who is 20 or more units from a captive still seated in a vehicle gives
        ' up the kidnapping.
        If (IsKidnapping And Not Player.Character.isSittingInVehicle() And Exists(KidnapPed)) Then
            If (Player.Character.Position.DistanceTo(KidnapPed.Position) >= 20 And KidnapPed.isSittingInVehicle()) Then
                IsKidnapping = False
            End If
        End If

        If (IsKidnapping) Then
            ' Hideout blips appear only once the chat has ended (stage 0). While the chat runs
            ' they keep the hidden state they were given at creation.
            If (StartConversationStage = 0 And Exists(HideOutPoint1)) Then
                HideOutPoint1.Display = CType(4, BlipDisplay)
            End If
            If (StartConversationStage = 0 And Exists(HideOutPoint2)) Then
                HideOutPoint2.Display = CType(4, BlipDisplay)
            End If
            If (StartConversationStage = 0 And Exists(HideOutPoint3)) Then
                HideOutPoint3.Display = CType(4, BlipDisplay)
            End If
        Else
            ' Whenever no kidnapping is active, all hideout blips and the exchange blip are hidden
            ' again, including during and after a hand-over.
            If (Exists(HideOutPoint1)) Then
                HideOutPoint1.Display = CType(0, BlipDisplay)
            End If
            If (Exists(HideOutPoint2)) Then
                HideOutPoint2.Display = CType(0, BlipDisplay)
            End If
            If (Exists(HideOutPoint3)) Then
                HideOutPoint3.Display = CType(0, BlipDisplay)
            End If
            If (Exists(ExchangePoint)) Then
                ExchangePoint.Display = CType(0, BlipDisplay)
            End If
        End If


        If (IsKidnapping And Exists(KidnapPed)) Then
            ' Clearing the mission flag and IsKidnapping here means the release block below skips
            ' this ped, because it only releases a captive whose health is above 0.
            If (KidnapPed.Health <= 0) Then
                Game.DisplayText("Kidnapped is dead! Deal is off!")
                KidnapPed.isRequiredForMission = False
                IsKidnapping = False
            End If

            ' A living captive who is out of every vehicle and not parked in a hideout ends the
            ' kidnapping.
            If (Not KidnapPed.isSittingInVehicle() And Not KidnappedIsInHideOut) Then
                IsKidnapping = False
            End If
        End If

        ' Once nothing is pending, the captive is handed back to the game and flees, once.
        If (Exists(KidnapPed) And Not IsKidnapping And Not IsExchangeBeingMade And Not ExchangeIsCompleted) Then
            If (KidnapPed.Health > 0) Then

                ' Restoring permanent events and clearing the mission flag undoes what the key
                ' press set. Setting KidnapPed to Nothing stops this block from repeating on later
                ' ticks.
                KidnapPed.BlockPermanentEvents = False
                KidnapPed.Task.ClearAll()
                KidnapPed.Task.FleeFromChar(Player.Character)
                KidnapPed.isRequiredForMission = False
                KidnapPed.NoLongerNeeded()
                KidnapPed = Nothing

            End If
        End If


        'A cop nearby? The kidnapped may scream for help
        If (IsKidnapping And StartConversationStage = 0 And Exists(KidnapPed)) Then

            ' Peds within 16 units of the captive are scanned, and only the type compared below
            ' can set off the scream.
            NearbyPeds = World.GetPeds(KidnapPed.Position, 16)

            For Each NearbyPed In NearbyPeds

                If (Exists(NearbyPed) And NearbyPed.PedType = CType(2, PedType)) Then

                    ' Example: ChancePedScream 30 gives a threshold of 10, so draws 1 to 9 scream,
                    ' a chance of 9 in 99 for each matching ped on each tick. The captive must
                    ' also be seated in a vehicle.
                    If (NeverCalledPolice And KidnapPed.isSittingInVehicle() And (Rnd.Next(1, 100) < (ChancePedScream / 3) Or (ScreamIfWanted = 1 And Player.WantedLevel > 0))) Then
                        DisplayConversation("HELP! POLICE! I'm being kidnapped!", "", 3000, System.Drawing.Color.SteelBlue)
                        If (Player.WantedLevel < WantedStars) Then
                            Player.WantedLevel = WantedStars

                        End If
                        ' Stage 32 starts the apology branch (32 to 35). The conversation block
                        ' needs a wanted level of 0, so it waits until the stars are lost.
                        StartConversationStage = 32
                        NeverCalledPolice = False
                    End If

                End If
            Next
        End If

        ' Hideout drop-off and pick-up happen only after the chat is over (stage 0) and while the
        ' player is in a vehicle.
        If (IsKidnapping And StartConversationStage = 0 And Player.Character.isSittingInVehicle() And Exists(KidnapPed)) Then

            ' The player must be almost stopped (speed of 2 or less) and within 5 units of one
            ' hideout centre. The middle hideout uses a strict less-than.
            If ((Player.Character.CurrentVehicle.Speed <= 2) And (Player.Character.Position.DistanceTo(New Vector3(-476.0F, 1749.0F, 9.0F)) <= 5 Or Player.Character.Position.DistanceTo(New Vector3(-1285.7F, -604.2F, 2.4F)) < 5 Or Player.Character.Position.DistanceTo(New Vector3(1454.0F, -316.5F, 14.4F)) <= 5)) Then
                ' A nonzero native result for greyed-out stars counts as having escaped, just like
                ' a wanted level of 0.
                If (Player.WantedLevel = 0 Or GTA.Native.Function.Call(Of Integer)("PLAYER_HAS_GREYED_OUT_STARS", Player.Index) <> 0) Then
                    ' Drop-off is chosen when the captive is not yet hidden and the latch is
                    ' clear. Every other case goes to the retrieval branch.
                    If ((Not KidnappedIsInHideOut) And (Not HasToLeaveHideOutArea)) Then
                        If (Exists(KidnapPed.CurrentVehicle)) Then
                            If (KidnapPed.CurrentVehicle = Player.Character.CurrentVehicle) Then
                                'Kidnappers leave with their captive...
                                Game.FadeScreenOut(1000)
                                Wait(1000)
                                Player.CanControlCharacter = False
                                KidnapModel = KidnapPed.Model
                                KidnapPed.Visible = False
                                KidnapPed.Task.LeaveVehicleImmediately(Player.Character.CurrentVehicle)
                                ' Polls every 100 ms until the game reports that the captive has
                                ' left the vehicle, so the teleport below does not act on a seated
                                ' ped.
                                While (KidnapPed.CurrentVehicle <> Nothing)
                                    Wait(100)
                                End While
                                ' Each hideout has its own placement spot, chosen by which centre
                                ' the captive is within 50 units of. If none match, the captive
                                ' stays where it left the car.
                                If (KidnapPed.Position.DistanceTo(New Vector3(-476.0F, 1749.0F, 9.0F)) <= 50) Then
                                    KidnapPed.Position = New Vector3(-465.0F, 1749.0F, 20.0F)
                                End If
                                If (KidnapPed.Position.DistanceTo(New Vector3(-1285.7F, -604.2F, 2.4F)) <= 50) Then
                                    KidnapPed.Position = New Vector3(-1290.0F, -610.0F, 3.0F)
                                End If
                                If (KidnapPed.Position.DistanceTo(New Vector3(1454.0F, -316.5F, 14.4F)) <= 50) Then
                                    KidnapPed.Position = New Vector3(1454.0F, -316.5F, 25.0F)
                                End If
                                KidnapPed.Task.ClearAll()
                                Game.FadeScreenIn(2000)
                                Player.CanControlCharacter = True
                                Game.DisplayText("Kidnapped is locked in, come to this spot to retrieve him at any time!", 3000)
                                ' From now on the captive is hidden and outside the vehicle, which
                                ' the not-in-vehicle check above tolerates only because of this
                                ' flag.
                                KidnappedIsInHideOut = True
                            End If
                        End If

                    Else

                        ' Retrieval needs a car. A stop in a non-car vehicle shows this message
                        ' whether or not the latch is set.
                        If (Player.Character.CurrentVehicle.Model.isCar) Then

                            If (Not HasToLeaveHideOutArea) Then
                                ' Any result other than -3 counts as a free seat; -3 leads to the
                                ' no-free-seats message.
                                If (Player.Character.CurrentVehicle.GetFreePassengerSeat() <> -3) Then
                                    ' The captive must be within 50 units of the player, so a
                                    ' captive hidden at a different hideout is reported as not
                                    ' being here.
                                    If (KidnapPed.Position.DistanceTo(Player.Character.Position) <= 50) Then
                                        Game.FadeScreenOut(2000)
                                        Player.CanControlCharacter = False
                                        Wait(2000)
                                        KidnapPed.Visible = True
                                        ' Seats the captive in the free seat that
                                        ' GetFreePassengerSeat reports.
                                        KidnapPed.WarpIntoVehicle(Player.Character.CurrentVehicle, Player.Character.CurrentVehicle.GetFreePassengerSeat())
                                        Game.FadeScreenIn(2000)
                                        Player.CanControlCharacter = True
                                        Game.DisplayText("Kidnapped is retrieved!", 3000)
                                        KidnappedIsInHideOut = False
                                    Else
                                        Game.DisplayText("Kidnapped is not in this hideout!", 3000)
                                    End If
                                Else
                                    Game.DisplayText("Your car has no free seats! Can't retrieve the kidnapped!")
                                End If
                            End If

                        Else
                            Game.DisplayText("You need a car to put the kidnapped in")
                        End If

                    End If
                Else
                    Game.DisplayText("Lose your wanted level...")
                End If
                ' Set after every tick stopped at a hideout. Without it, the tick after a drop-off
                ' would see KidnappedIsInHideOut and warp the captive straight back into the car.
                HasToLeaveHideOutArea = True
            Else
                ' Only moving off, or leaving the 5-unit area, clears the latch and allows the
                ' next action at a hideout.
                HasToLeaveHideOutArea = False
            End If


        End If


        ' Hours is 0 from the key press until stage 21, so none of the exchange timing runs before
        ' the raise time is known.
        If (IsKidnapping And Hours > 0) Then

            ' This 2,100 ms window, from 3.7 s to 1.6 s before ExchangeTime, spawns the loved one
            ' once, before the hand-over window below opens at ExchangeTime - 600.
            If (Not HasCreatedLovedOnePed And Game.GameTime < (ExchangeTime - 1600) And Game.GameTime > (ExchangeTime - 3700)) Then
                HasCreatedLovedOnePed = True

                ' The loved one is created with the captive's model at the waypoint blip's
                ' position and carries the ransom as its own money.
                LovedOnePed = World.CreatePed(KidnapPed.Model, ExchangePoint.Position)
                LovedOnePed.Money = Ransom
                LovedOnePed.BlockPermanentEvents = True
                LovedOnePed.Task.ClearAll()
                ' The static waypoint blip is swapped for one attached to the ped, so the marker
                ' follows the loved one if it moves.
                If (Exists(ExchangePoint)) Then
                    ExchangePoint.Delete()
                End If
                ExchangePoint = Blip.AddBlip(LovedOnePed)
                ExchangePoint.Color = CType(8, BlipColor)
                ExchangePoint.Icon = CType(78, BlipIcon)
                ExchangePoint.Display = CType(4, BlipDisplay)

            End If

            ' The hand-over window opens 600 ms before ExchangeTime and closes when the
            ' LovedOneBelief hours run out.
            If (Game.GameTime >= (ExchangeTime - 600) And Game.GameTime <= (ExchangeTime + LovedOneBelief * 60 * 1000) And Exists(LovedOnePed) And Exists(KidnapPed)) Then
                ' The player and the captive must both be within 30 units of the loved one, with
                ' the captive still in a vehicle.
                If (Player.Character.Position.DistanceTo(LovedOnePed.Position) <= 30 And KidnapPed.Position.DistanceTo(LovedOnePed.Position) <= 30 And KidnapPed.CurrentVehicle <> Nothing) Then
                    ' The height check keeps out a captive on a bridge or road level above or
                    ' below. The vehicle must be nearly stopped (speed of 1 or less).
                    If ((Math.Abs(KidnapPed.Position.Z - LovedOnePed.Position.Z) <= 3) AndAlso KidnapPed.CurrentVehicle.Speed <= 1) Then
                        'Deploy KidnapPed

                        KidnapPed.Task.ClearAll()
                        KidnapPed.Task.RunTo(LovedOnePed.Position)
                        LovedOnePed.Task.TurnTo(KidnapPed)
                        Game.DisplayText("Exchange begun!")
                        DisplayConversation("Oh my god! You came!", "", 2000, System.Drawing.Color.SteelBlue)
                        ' Clearing IsKidnapping while setting IsExchangeBeingMade keeps the
                        ' release block from freeing the captive mid-exchange, and it hides the
                        ' exchange blip.
                        IsKidnapping = False
                        IsExchangeBeingMade = True
                    End If
                End If
            End If


            If (Not IsExchangeBeingMade And Not ExchangeIsCompleted) Then
                ' With k = DisplayWarningSince - i, the loop covers k from DisplayWarningSince
                ' down to 1. Example: a value of 3 gives warnings 3, 2 and 1 hours before
                ' ExchangeTime.
                For i = 0 To DisplayWarningSince - 1
                    ' Each window runs from 1000 ms before to 1100 ms after its moment. That is
                    ' 2.1 s, just over the 2 s tick interval, so exactly one tick normally falls
                    ' inside it.
                    If (Game.GameTime < (ExchangeTime - (DisplayWarningSince - i) * 60 * 1000) + 1100 And Game.GameTime > (ExchangeTime - (DisplayWarningSince - i) * 60 * 1000) - 1000) Then
                        If ((DisplayWarningSince - i) > 1) Then
                            Game.DisplayText((DisplayWarningSince - i) & " hours left to exchange kidnapped. Exchange point is indicated by the $ mark.", 5000)
                        Else
                            Game.DisplayText((DisplayWarningSince - i) & " hour left to exchange kidnapped. Exchange point is indicated by the $ mark.", 5000)
                        End If

                    End If
                Next

                ' Countdown after ExchangeTime. With LovedOneBelief 3, the message at ExchangeTime
                ' says 3 hours, the one at +2 hours says 1 hour, and the deadline is +3 hours.
                For j = 1 To LovedOneBelief
                    If (Game.GameTime < (ExchangeTime + (LovedOneBelief - j) * 60 * 1000) + 1100 And Game.GameTime > (ExchangeTime + (LovedOneBelief - j) * 60 * 1000) - 1000) Then
                        If (j > 1) Then
                            Game.DisplayText("Exchange appointment is on! Go to the $ mark on the map with the kidnapped! You have " & j & " hours left!", 5000)
                        Else
                            Game.DisplayText("Exchange appointment is on! Go to the $ mark on the map with the kidnapped! You have " & j & " hour left!", 5000)
                        End If
                    End If
                Next

                ' Past the deadline the kidnapping ends. Because IsKidnapping is now false, the
                ' enclosing block and this message do not run again.
                If (Game.GameTime > (ExchangeTime + LovedOneBelief * 60 * 1000)) Then
                    Game.DisplayText("Exchange appointment not met! Kidnapped folks won't believe you anymore. Deal is off.", 5000)
                    IsKidnapping = False
                    If (Exists(LovedOnePed)) Then LovedOnePed.NoLongerNeeded()
                End If
            End If
        End If

        ' Runs while the captive is walking over, and decides between an attack on the loved one
        ' and a completed hand-over.
        If (IsExchangeBeingMade And Exists(LovedOnePed) And Exists(KidnapPed)) Then
            ' Hurting the loved one sends both peds fleeing and completes the exchange with no
            ' money pickup, though an ambush can still follow.
            If (LovedOnePed.HasBeenDamagedBy(Player.Character)) Then
                If (LovedOnePed.Health > 0) Then LovedOnePed.Task.FleeFromChar(Player.Character)
                If (KidnapPed.Health > 0) Then KidnapPed.Task.FleeFromChar(Player.Character)

                LovedOnePed.NoLongerNeeded()
                KidnapPed.NoLongerNeeded()
                IsExchangeBeingMade = False
                ExchangeIsCompleted = True
                ' Next(1, 101) yields 1 to 100, so the chance is ChanceAmbush − 1 percent.
                If (Rnd.Next(1, 101) < ChanceAmbush) Then
                    Ambush = True
                Else
                    Ambush = False
                End If
                If (Ambush) Then
                    Game.DisplayText("You were ambushed!")
                    Player.WantedLevel = WantedStars
                End If
            Else
                ' The hand-over completes once the captive gets within 3 units of the loved one.
                If (KidnapPed.Position.DistanceTo(LovedOnePed.Position) <= 3) Then

                    If (Rnd.Next(1, 101) < ChanceAmbush) Then
                        Ambush = True
                    Else
                        Ambush = False
                    End If
                    If (Ambush) Then
                        Msg = "Now deal with the cops, you scum!"
                    Else
                        Msg = ""
                    End If
                    KidnapPed.Task.ClearAll()
                    LovedOnePed.Task.ClearAll()
                    ' AlwaysKeepTask keeps both peds fleeing instead of letting the game swap
                    ' their flee task for something else.
                    KidnapPed.Task.AlwaysKeepTask = True
                    LovedOnePed.Task.AlwaysKeepTask = True
                    LovedOnePed.Task.FleeFromChar(Player.Character)
                    KidnapPed.Task.FleeFromChar(Player.Character)
                    DisplayConversation("Here's your money...", Msg, 2000, System.Drawing.Color.SteelBlue)
                    If (Ambush) Then
                        Game.DisplayText("You were ambushed!")
                        Player.WantedLevel = WantedStars
                    End If
                    ' The ransom appears as a pickup at ground level under the loved one. Zeroing
                    ' the ped's money leaves the pickup as the only copy of the ransom.
                    Pickup.CreateMoneyPickup(World.GetGroundPosition(LovedOnePed.Position), Ransom)
                    LovedOnePed.Money = 0
                    IsExchangeBeingMade = False
                    ' ExchangeIsCompleted keeps the release block from acting on this captive
                    ' until the next key press resets it.
                    ExchangeIsCompleted = True

                End If
            End If
        End If

        If (Not IsKidnapping And Exists(ExchangePoint)) Then
            ExchangePoint.Display = CType(0, BlipDisplay)
        End If

        ' Every condition must hold for the chat to advance. If any fails, the stage stays frozen
        ' and the chat resumes where it stopped once conditions return.
        If (StartConversationStage > 0 AndAlso IsKidnapping AndAlso Player.WantedLevel = 0 AndAlso Exists(KidnapPed) AndAlso Exists(Player.Character.CurrentVehicle) AndAlso KidnapPed.isSittingInVehicle() AndAlso (Player.Character.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) = Player.Character) AndAlso KidnapPed.Health > 0 AndAlso Player.Character.Health > 0 AndAlso Player.CanControlCharacter AndAlso Not Native.Function.Call(Of Boolean)("IS_PLAYER_BEING_ARRESTED") AndAlso Player.Character.CurrentVehicle.Health > 0 AndAlso Player.Character.CurrentVehicle.IsUpright) Then

            ' Each tick handles one stage, about 2 s apart. Stages with no branch (1, 7, 9, 11, 12
            ' and others) are silent ticks that leave the previous line on screen.
            If (StartConversationStage = 2) Then
                If (Rnd.Next(1, 3) = 1) Then
                    DisplayConversation("Smile, you're being kidnapped...", "", 2000, System.Drawing.Color.White)
                Else
                    DisplayConversation("Guess who just got kidnapped...", "", 2000, System.Drawing.Color.White)
                End If
                ' Because of the increment at the end, setting 5 here lands on 6. With CutTheChat
                ' on, the chat jumps straight to the waypoint request. The later shortcuts work
                ' the same way: 11 lands on 12, 19 on 20 and 25 on 26. The lines on the stages
                ' jumped over are skipped.
                If (CutTheChat = 1) Then
                    StartConversationStage = 5
                End If
            ElseIf (StartConversationStage = 3) Then
                If (Rnd.Next(1, 3) = 1) Then
                    DisplayConversation("Oh no! Please No!", "", 2000, System.Drawing.Color.SteelBlue)
                Else
                    DisplayConversation("Oh no! This can't be real!", "", 2000, System.Drawing.Color.SteelBlue)
                End If
            ElseIf (StartConversationStage = 4) Then
                DisplayConversation("Call now your folks and ask them a ransom for your life!", "", 2000, System.Drawing.Color.White)
            ElseIf (StartConversationStage = 5) Then
                DisplayConversation("Where do you want us to meet?", "", 2000, System.Drawing.Color.SteelBlue)
            ElseIf (StartConversationStage = 6 And Game.GetWaypoint = Nothing) Then
                StartConversationStage -= 1
                Game.DisplayText("Put a GPS blip on the map to indicate the kidnapping exchange point!", 4000)
            ElseIf (StartConversationStage = 6 And Game.GetWaypoint <> Nothing) Then
                If (Exists(ExchangePoint)) Then
                    ExchangePoint.Delete()
                End If
                ' The exchange point is copied from the waypoint position at this moment, so
                ' moving the waypoint later does not change it.
                ExchangePoint = Blip.AddBlip(Game.GetWaypoint.Position)
                ExchangePoint.Display = CType(2, BlipDisplay)
                ExchangePoint.Icon = CType(78, BlipIcon)
                DisplayConversation("Tell your people the exchange is going to be at ", World.GetStreetName(Game.GetWaypoint.Position) & "!", 4000, System.Drawing.Color.White)
                If (CutTheChat = 1) Then
                    StartConversationStage = 11
                End If
            ElseIf (StartConversationStage = 8) Then
                If (Rnd.Next(1, 3) = 1) Then
                    DisplayConversation("Ok, everything is gonna be alright, you'll have your ", "money! Oh god!", 4000, System.Drawing.Color.SteelBlue)
                Else
                    DisplayConversation("Ok, they will get your money! Please", "sir, don't hurt me!", 4000, System.Drawing.Color.SteelBlue)
                End If
            ElseIf (StartConversationStage = 10) Then
                KidnapPed.Task.UseMobilePhone()
                Game.DisplayText("Dialing...", 6000)
                Game.PlayPhoneKeypadTone(82243255)
            ElseIf (StartConversationStage = 13) Then
                DisplayConversation(LovedOneName() & ", I was kidnapped! I need some cash to pay for my ", "freedom!", 6000, System.Drawing.Color.SteelBlue)
            ElseIf (StartConversationStage = 16) Then
                DisplayConversation("Ok! I'll tell this nice gentleman here...", "", 2000, System.Drawing.Color.SteelBlue)
            ElseIf (StartConversationStage = 17) Then
                KidnapPed.Task.ClearAll()
                ' Next with MaxRansom + 1 makes both bounds inclusive. Example: a draw of 5 is
                ' shown as "$5,000.00", and Ransom becomes 5000.
                Ransom = Rnd.Next(MinRansom, MaxRansom + 1)
                DisplayConversation("I was told that they can raise as much as $" & Ransom & ",000.00.", " Please tell me that's sufficient!", 4000, System.Drawing.Color.SteelBlue)
                Ransom = Ransom * 1000
                If (CutTheChat = 1) Then
                    StartConversationStage = 19
                End If

            ElseIf (StartConversationStage = 19) Then
                DisplayConversation("For " & GetCurse() & " like you is more than sufficient!", "How long will they take to raise the money?", 4000, System.Drawing.Color.White)
            ElseIf (StartConversationStage = 21) Then
                ' Example with MinRaiseTime 2 and MaxRaiseTime 7: a draw of 5 gives 5 / 2 = 2.5,
                ' which Math.Round's default round-half-to-even turns into 2, so Hours = 4. A draw
                ' of 7 gives 3.5, which rounds to 4, so Hours = 8.
                Hours = Rnd.Next(MinRaiseTime, MaxRaiseTime + 1)
                Hours = CType(Math.Round(Hours / MinRaiseTime) * MinRaiseTime, Integer)
                ' Each "hour" is 60,000 ms of Game.GameTime, so 4 hours puts ExchangeTime 240 s
                ' ahead.
                ExchangeTime = Game.GameTime + (60 * Hours * 1000)
                DisplayConversation("They need at least " & Hours & " hours...", "Please tell me everything is gonna be alright!", 4000, System.Drawing.Color.SteelBlue)
                If (CutTheChat = 1) Then
                    StartConversationStage = 25
                End If
            ElseIf (StartConversationStage = 23) Then
                If (Rnd.Next(1, 3) = 1) Then
                    DisplayConversation("'Some' things can be alright if I think they should be ", "alright. Otherwise, I'll kill you.", 4000, System.Drawing.Color.White)
                Else
                    DisplayConversation("Can't tell that. I'm sorry.", "", 4000, System.Drawing.Color.White)
                End If

            ElseIf (StartConversationStage = 25) Then
                If (Rnd.Next(1, 3) = 1) Then
                    DisplayConversation("Oh no, please no!", "", 2000, System.Drawing.Color.SteelBlue)
                Else
                    DisplayConversation("God, help me, please!", "", 2000, System.Drawing.Color.SteelBlue)
                End If
            ElseIf (StartConversationStage = 26 And DisplayHelp = 1) Then
                Game.DisplayText("The exchange point is marked on the radar under the $ icon. A message will appear indicating the exchange time is near.", 5000)
            ElseIf (StartConversationStage = 30 And DisplayHelp = 1) Then
                Game.DisplayText("Abandon the car to give up the kidnapping. Go to a 'Hands Up' mark on the radar to hide and retrieve the kidnapped.", 5000)
            ElseIf (StartConversationStage = 31) Then
                ' Setting -1 lets the increment below land on 0, which ends the chat and turns on
                ' the hideout blips and the hideout and scream checks.
                StartConversationStage = -1
            ElseIf (StartConversationStage = 32) Then
                If (Rnd.Next(1, 3) = 1) Then
                    DisplayConversation("I'm so, so sorry I have called the cops... Please,", "forgive me!!", 4000, System.Drawing.Color.SteelBlue)
                Else
                    DisplayConversation("I swear to god I won't call the cops again! Please,", "forgive me!!", 4000, System.Drawing.Color.SteelBlue)
                End If
            ElseIf (StartConversationStage = 33) Then
                If (Rnd.Next(1, 3) = 1) Then
                    DisplayConversation("You STUPID!! I'm going to unload a whole clip at your", "face as soon as I get my money!!", 4000, System.Drawing.Color.White)
                Else
                    DisplayConversation("You had your chance. Don't ask for a second one.", "", 4000, System.Drawing.Color.White)
                End If
            ElseIf (StartConversationStage = 35) Then
                ' The end of the apology branch. The increment below again lands on 0.
                StartConversationStage = -1
                DisplayConversation("Oh no... Oh NO!! Please forgive me!!", "", 2000, System.Drawing.Color.SteelBlue)
            End If
            ' Runs after every branch that matched or not, which is why the shortcuts set one less
            ' than the stage they aim for.
            StartConversationStage += 1
        End If

        ' The captive panics aloud on draws 1 to 9 of 1 to 99 on each tick, while sharing the
        ' player's vehicle.
        If (IsKidnapping And Player.Character.CurrentVehicle <> Nothing And Exists(KidnapPed) AndAlso KidnapPed.isSittingInVehicle() AndAlso KidnapPed.CurrentVehicle = Player.Character.CurrentVehicle And Rnd.Next(1, 100) < 10) Then
            Native.Function.Call("SAY_AMBIENT_SPEECH", KidnapPed, "Panic", 1, 1, 0)
        End If
    End Sub

    'A key press event for the script
    Private Sub Kidnapping_KeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)
        Dim CheckPedCode As Integer
        ' The key is checked through the game-key state, so the vehicle test also filters out
        ' presses made on foot.
        If (Game.IsGameKeyPressed(CType(23, GameKey)) And Player.Character.isSittingInVehicle()) Then
            If Not IsKidnapping Then
                ' A kidnapping can start only when the player drives the car, is alive and has no
                ' wanted level.
                If (Player.Character.CurrentVehicle.GetPedOnSeat(VehicleSeat.Driver) = Player.Character And Player.Character.Health > 0 And Player.WantedLevel = 0) Then
                    v = Player.Character.CurrentVehicle
                    If (v.Model.isCar) Then

                        ' CheckPed may have set KidnapPed even when it returns something other
                        ' than 4, which is why the next line clears it.
                        CheckPedCode = CheckPed()
                        ' A refused passenger is not the captive
                        If (CheckPedCode <> 0 And CheckPedCode <> 4) Then KidnapPed = Nothing

                        If (CheckPedCode = 0) Then
                            Game.DisplayText("There's nobody in the car to kidnap!")
                        End If

                        If (CheckPedCode = 1) Then
                            Game.DisplayText("Prostitutes have nobody!")
                        End If

                        If (CheckPedCode = 2) Then
                            Game.DisplayText("Bums have nobody!")
                        End If

                        If (CheckPedCode = 3) Then
                            Game.DisplayText("You can't kidnap a cop!")
                        End If

                        If (CheckPedCode = 5) Then
                            Game.DisplayText("You can't kidnap a friend!")
                        End If

                        If (CheckPedCode = 6) Then
                            Game.DisplayText("You don't want to kidnap a gang member!")
                        End If

                        If (CheckPedCode = 7) Then
                            Game.DisplayText("There' more than one person in the car! Can't kidnap!")
                        End If


                        ' Code 4 is the only code that starts a kidnapping. Every flag from the
                        ' previous one is reset here, so a completed or failed run leaves nothing
                        ' behind.
                        If (CheckPedCode = 4) Then
                            IsKidnapping = True
                            Hours = 0
                            ' Stage 1 has no branch, so the first tick only advances it and the
                            ' first line appears on the tick after.
                            StartConversationStage = 1
                            KidnapPed.Task.ClearAll()
                            KidnapPed.BlockPermanentEvents = True
                            KidnapPed.isRequiredForMission = True
                            KidnapPed.Task.AlwaysKeepTask = True
                            LovedOneIsDead = False
                            HasCreatedLovedOnePed = False
                            ExchangeIsCompleted = False
                            IsExchangeBeingMade = False
                            KidnappedIsInHideOut = False
                            NeverCalledPolice = True
                            Game.DisplayText("You started a kidnapping! Doors are locked!")
                        End If
                    End If
                End If
            Else
                Game.DisplayText("You are already kidnapping a person!")
            End If
        End If

    End Sub

    ' A function that checks who is in the car of the player
    Private Function CheckPed() As Integer

        ' 0 is returned if no qualifying passenger is found: an empty front seat, or a dead front
        ' passenger, and no occupied rear seats.
        CheckPed = 0

        v = Player.Character.CurrentVehicle

        ' Only the front passenger seat and, in cars with more than two passenger seats, the two
        ' rear seats are inspected.
        If (Not v.IsSeatFree(VehicleSeat.RightFront)) Then
            p = v.GetPedOnSeat(VehicleSeat.RightFront)

            If (p.Health > 0) Then
                ' The checks run in order and later matches overwrite earlier ones. A ped of an
                ' accepted type who is required for a mission or is in a group ends with 5, even
                ' though KidnapPed was already set.
                If (p.PedType = CType(20, PedType)) Then
                    CheckPed = 1
                End If

                If (p.PedType = CType(19, PedType)) Then
                    CheckPed = 2
                End If

                If ((p.PedType = CType(2, PedType)) OrElse (p.PedType = CType(17, PedType))) Then
                    CheckPed = 3
                End If

                If ((p.PedType = CType(1, PedType)) OrElse (p.PedType = CType(0, PedType)) OrElse (p.PedType = CType(16, PedType))) Then
                    CheckPed = 4
                    KidnapPed = p
                End If

                If (p.isRequiredForMission OrElse p.IsInGroup) Then
                    CheckPed = 5
                End If

                ' A living front passenger who matched none of the checks gets 6.
                If (CheckPed = 0) Then
                    CheckPed = 6

                End If

            End If

        End If

        ' A rear occupant is examined only when the result so far is 0 or 5. Any other result, or
        ' a dead rear occupant, makes the result 7.
        If (v.PassengerSeats > 2) Then
            If (Not v.IsSeatFree(VehicleSeat.LeftRear)) Then
                p = v.GetPedOnSeat(VehicleSeat.LeftRear)
                If ((CheckPed = 0 Or CheckPed = 5) And p.Health > 0) Then

                    If (p.PedType = CType(20, PedType)) Then
                        CheckPed = 1
                    End If

                    If (p.PedType = CType(19, PedType)) Then
                        CheckPed = 2
                    End If

                    If ((p.PedType = CType(2, PedType)) OrElse (p.PedType = CType(17, PedType))) Then
                        CheckPed = 3
                    End If

                    If ((p.PedType = CType(1, PedType)) OrElse (p.PedType = CType(0, PedType)) OrElse (p.PedType = CType(16, PedType))) Then
                        CheckPed = 4
                        KidnapPed = p
                    End If

                    If (p.isRequiredForMission OrElse p.IsInGroup) Then
                        CheckPed = 5
                    End If

                    If (CheckPed = 0) Then
                        CheckPed = 6

                    End If

                Else
                    ' Example: a valid front passenger (4) plus anyone in the left rear seat gives
                    ' 7, so the car must hold exactly one candidate.
                    CheckPed = 7
                End If

            End If

            If (Not v.IsSeatFree(VehicleSeat.RightRear)) Then
                p = v.GetPedOnSeat(VehicleSeat.RightRear)
                ' The right rear seat uses the same rule on the result left by the seats before
                ' it, so two rear occupants also give 7.
                If ((CheckPed = 0 Or CheckPed = 5) And p.Health > 0) Then

                    If (p.PedType = CType(20, PedType)) Then
                        CheckPed = 1
                    End If

                    If (p.PedType = CType(19, PedType)) Then
                        CheckPed = 2
                    End If

                    If ((p.PedType = CType(2, PedType)) OrElse (p.PedType = CType(17, PedType))) Then
                        CheckPed = 3
                    End If

                    If ((p.PedType = CType(1, PedType)) OrElse (p.PedType = CType(0, PedType)) OrElse (p.PedType = CType(16, PedType))) Then
                        CheckPed = 4
                        KidnapPed = p
                    End If

                    If (p.isRequiredForMission OrElse p.IsInGroup) Then
                        CheckPed = 5
                    End If

                    If (CheckPed = 0) Then
                        CheckPed = 6

                    End If
                Else
                    CheckPed = 7
                End If
            End If

        End If

    End Function

End Class
