' The script's jobs, played as the game plays them: commands into the stand-in game, printed
' lines out. The tests share the stand-in's world and the settings file, so they run one by one.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test goes through Play, which changes Kidnapping.ini for one run and restores it, and
''' checks only the printed transcript, with InOrder, Count or plain contains checks.
''' </summary>
Public Class KidnappingTests

    ' Drives a car with one passenger, puts a waypoint and starts the kidnapping
    Private Const Kidnap As String = "car 1|seat 0 0|waypoint 100 200 0|key 23"
    ''' <summary>
    ''' The drive command moves the player's car here and sets its speed to 0; the hideout tests
    ''' expect their hideout messages after arriving at this spot.
    ''' </summary>
    Private Const Hideout1 As String = "drive -476 1749 9"

    ' Plays the commands, split at |, with settings changed in Kidnapping.ini for this run
    Private Shared Function Play(ByVal Settings As String, ByVal Commands As String) As String
        ' The settings file is read from the test output folder, so Kidnapping.ini has to be
        ' copied there; ReadAllText throws if it is absent.
        Dim Ini As String = IO.Path.Combine(AppContext.BaseDirectory, "Kidnapping.ini")
        Dim Shipped As String = IO.File.ReadAllText(Ini)
        Dim Changed As String = Shipped
        For Each Setting As String In Settings.Split(" "c, StringSplitOptions.RemoveEmptyEntries)
            ' Each NAME=VALUE replaces a whole line starting with NAME=, since Multiline lets ^
            ' and $ match at each line; "MinRaiseTime=4" gives the pattern ^MinRaiseTime=.*$, and
            ' a name not in the file changes nothing.
            Changed = Text.RegularExpressions.Regex.Replace(Changed, "^" & Setting.Split("="c)(0) & "=.*$", Setting, Text.RegularExpressions.RegexOptions.Multiline)
        Next
        Dim Output As New IO.StringWriter()
        Try
            ' The changed text is in place for the whole of Run, and the Finally writes the
            ' shipped text back even when Run throws, so one test's settings do not reach the
            ' next.
            IO.File.WriteAllText(Ini, Changed)
            ' Commands are split at | into lines, so no command may contain |; Run reads until the
            ' StringReader ends.
            StandInGame.StandInGame.Run(New IO.StringReader(Commands.Replace("|", vbLf)), Output)
        Finally
            IO.File.WriteAllText(Ini, Shipped)
        End Try
        Return Output.ToString()
    End Function

    ' Each part comes after the one before it
    Private Shared Sub InOrder(ByVal Output As String, ByVal ParamArray Parts() As String)
        Dim At As Integer = 0
        For Each Part As String In Parts
            ' The search resumes at the start of the last match, not its end, so parts must appear
            ' in the given order but may overlap: InOrder("a b", "a", "a") passes.
            At = Output.IndexOf(Part, At)
            ' The assert stops the loop at the first missing part, before IndexOf could be called
            ' with -1.
            Assert.True(At >= 0, "missing in order: " & Part & vbLf & Output)
        Next
    End Sub

    Private Shared Function Count(ByVal Output As String, ByVal Part As String) As Integer
        ' Escape makes the part literal, so characters such as $ or ! count as themselves; matches
        ' do not overlap.
        Return Text.RegularExpressions.Regex.Matches(Output, Text.RegularExpressions.Regex.Escape(Part)).Count
    End Function

    <Fact>
    Public Sub KidnapKeyStartsAKidnappingOrSaysWhyNot()
        ' Each car 1 gives a new car with one passenger seat, and seat T S puts a ped of type T on
        ' seat S; the first key 23 comes before any car exists.
        Dim Output As String = Play("", "wait 2|key 23|car 1|key 23|seat 20 0|key 23|car 1|seat 19 0|key 23|car 1|seat 2 0|key 23|car 1|seat 0 0 required|key 23|wait 2|car 1|seat 5 0|key 23|car 3|seat 0 0|seat 0 2|key 23|car 3|seat 1 1|key 23|key 23")
        ' Keeps what follows "text: " on each line, dropping the time stamp; Trim removes the
        ' carriage return WriteLine leaves where the newline is CR LF.
        Dim Texts = Output.Split(vbLf).Where(Function(Line) Line.Contains("text: ")).Select(Function(Line) Line.Substring(Line.IndexOf("text: ") + 6).Trim())
        ' Assert.Equal compares the whole sequence, so an extra, missing or reordered text fails.
        Assert.Equal({"There's nobody in the car to kidnap!", "Prostitutes have nobody!", "Bums have nobody!", "You can't kidnap a cop!", "You can't kidnap a friend!", "You don't want to kidnap a gang member!", "There' more than one person in the car! Can't kidnap!", "You started a kidnapping! Doors are locked!", "You are already kidnapping a person!"}, Texts)
        Assert.DoesNotContain("flees", Output)
    End Sub

    <Fact>
    Public Sub ChatAsksForTheWaypointThenSetsRansomAndHours()
        Dim Output As String = Play("", "car 1|seat 0 0|key 23|wait 20|waypoint 100 200 0|wait 60")
        ' "[16.0s]" pins the prompt to game time 16000 ms, because Print stamps GameTime / 1000
        ' with one decimal.
        InOrder(Output, "kidnapped...", "SteelBlue: Oh no!", "White: Call now your folks", "Where do you want us to meet?", "Put a GPS blip", "[16.0s] text: Put a GPS blip", "waypoint at (100, 200, 0)", "added at (100, 200, 0)", "icon 78", "exchange is going to be at  / the street at (100, 200, 0)!", "Dialing...", "I was kidnapped!", "I'll tell this nice gentleman", "raise as much as $", "For ", "They need at least ", "The exchange point is marked", "Abandon the car")
        ' The ransom is printed in thousands as "$N,000.00", so the group holds the thousands:
        ' "$20,000.00" gives 20.
        Dim Ransom As Integer = CInt(Text.RegularExpressions.Regex.Match(Output, "as much as \$(\d+),000\.00").Groups(1).Value)
        Dim Hours As Integer = CInt(Text.RegularExpressions.Regex.Match(Output, "at least (\d+) hours").Groups(1).Value)
        Assert.InRange(Ransom, 10, 50)
        Assert.InRange(Hours, 2, 6)
        ' Hours must be even, so only 2, 4 or 6 pass.
        Assert.Equal(0, Hours Mod 2)
    End Sub

    <Fact>
    Public Sub CutTheChatSkipsTheLinesOnItsLandingStages()
        ' The main landing lines must still appear in order while none of the listed chat lines
        ' may appear anywhere.
        Dim Output As String = Play("CutTheChat=1", Kidnap & "|wait 60")
        InOrder(Output, "kidnapped...", "added at (100, 200, 0)", "exchange is going to be at", "I was kidnapped!", "raise as much as $", "They need at least ", "The exchange point is marked")
        For Each Skipped As String In {"Oh no! ", "Call now", "Where do you want us to meet?", "Ok, ", "Dialing...", "For ", "alright. Otherwise", "Can't tell that", "Oh no, please no!", "God, help me"}
            Assert.DoesNotContain(Skipped, Output)
        Next
    End Sub

    <Fact>
    Public Sub CaptiveCriesForHelpNearACopOncePerKidnapping()
        ' ped 2 5 0 0 puts a ped of type 2, PedType.Cop, 5 units from the origin, where the
        ' kidnapping car stands.
        Dim Output As String = Play("ChancePedScream=300", Kidnap & "|wait 64|ped 2 5 0 0|wait 2|wait 6|wanted 0|wait 20")
        InOrder(Output, "wanted level 2", "HELP! POLICE! I'm being kidnapped!", "wanted level 0", "forgive me!!", "Oh no... Oh NO!! Please forgive me!!")
        Assert.Equal(1, Count(Output, "HELP! POLICE!"))
        ' InOrder has already found "wanted level 0", so IndexOf is not -1 and the apology must
        ' not come before it.
        Assert.DoesNotContain("forgive me!!", Output.Substring(0, Output.IndexOf("wanted level 0")))
    End Sub

    <Fact>
    Public Sub HideoutLocksTheCaptiveInAndGivesThemBack()
        ' Drives to the hideout, away to the origin and back, waiting between moves so the script
        ' ticks at each place.
        Dim Output As String = Play("", Kidnap & "|wait 64|" & Hideout1 & "|wait 2|drive 0 0 0|wait 2|" & Hideout1 & "|wait 2|wait 4")
        InOrder(Output, "ped #2 leaves the vehicle", "Kidnapped is locked in", "Kidnapped is retrieved!")
        Assert.DoesNotContain("flees", Output)
    End Sub

    <Fact>
    Public Sub HideoutRefusals()
        ' Between hideout visits the commands set a wanted level, greyed-out stars with the car
        ' moving, another spot, new peds on the passenger seats and a bike; InOrder checks the
        ' lock-in and four refusals.
        Dim Output As String = Play("", "car 3|seat 0 0|waypoint 100 200 0|key 23|wait 64|wanted 1|" & Hideout1 & "|wait 2|greyed 1|speed 5|wait 2|speed 0|wait 2|drive 0 0 0|wait 2|drive 1454 -316.5 14.4|wait 2|seat 0 0|seat 0 1|seat 0 2|drive 0 0 0|wait 2|" & Hideout1 & "|wait 2|bike|drive 0 0 0|wait 2|" & Hideout1 & "|wait 2")
        InOrder(Output, "Lose your wanted level...", "Kidnapped is locked in", "Kidnapped is not in this hideout!", "Your car has no free seats!", "You need a car to put the kidnapped in")
    End Sub

    <Fact>
    Public Sub ExchangeCountdownWarnsThenCallsTheDealOff()
        ' Equal raise times fix the hours at 4, and wait 420 lets the countdown run out before the
        ' deal is called off.
        Dim Output As String = Play("MinRaiseTime=4 MaxRaiseTime=4", Kidnap & "|wait 420")
        InOrder(Output, "They need at least 4 hours", "3 hours left to exchange", "2 hours left to exchange", "1 hour left to exchange", "You have 2 hours left!", "You have 1 hour left!", "Exchange appointment not met!", "ped #2 flees")
    End Sub

    <Fact>
    Public Sub ExchangeHandsTheCaptiveOverForTheRansom()
        ' Fixing the ransom at 20 gives the $20000 pickup; ped #3 is the next ped after the player
        ' (#1) and captive (#2), since ped numbers follow World.Peds.Count.
        Dim Output As String = Play("MinRaiseTime=2 MaxRaiseTime=2 MinRansom=20 MaxRansom=20 ChanceAmbush=0", Kidnap & "|drive 110 200 0|wait 170")
        InOrder(Output, "ped #3 appears at (100, 200, 0)", "added on ped #3", "ped #2 runs to (100, 200, 0)", "Exchange begun!", "money pickup of $20000 at (100, 200, 0)", "Here's your money...")
        Assert.DoesNotContain("ambushed", Output)
    End Sub

    <Fact>
    Public Sub HurtingTheLovedOneMakesNoPickupAndAnAmbushBringsCops()
        ' hurt 3 takes 50 health from ped #3 at the exchange and records the player as its
        ' attacker; the test then expects an ambush, wanted level 2 and no pickup.
        Dim Output As String = Play("MinRaiseTime=2 MaxRaiseTime=2 ChanceAmbush=101", Kidnap & "|drive 110 200 0|wait 162|hurt 3|wait 6")
        InOrder(Output, "Exchange begun!", "ped #3 is hurt", "You were ambushed!", "wanted level 2")
        Assert.DoesNotContain("money pickup", Output)
    End Sub

    <Fact>
    Public Sub KidnappingEndsWhenTheCaptiveOrTheCarIsLost()
        ' The endings: captive ped #2 gets out; the player gets out and walks 30 units away; the
        ' player gets out and a new ped of type 0 takes the driver seat, -1.
        For Each Ending As String In {"leave 2", "leave|walk 30 0 0", "leave|seat 0 -1"}
            Dim Output As String = Play("", Kidnap & "|wait 64|" & Ending & "|wait 4")
            ' Blip #1 is the waypoint, because each Play resets Blip.Count to 0 and the waypoint
            ' command makes the first blip.
            For Each Seen As String In {"blip #1 hidden", "blip #5 hidden", "ped #2 flees from ped #1"}
                InOrder(Output, "blip #1 shown", Seen)
            Next
        Next
        ' kill sets health to -1; a dead captive must end the deal without fleeing.
        Dim Dead As String = Play("", Kidnap & "|wait 64|kill 2|wait 4")
        InOrder(Dead, "ped #2 is killed", "Kidnapped is dead! Deal is off!", "blip #1 hidden")
        Assert.DoesNotContain("flees", Dead)
    End Sub

End Class
