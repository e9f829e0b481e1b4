' Stand-in for the game's script hook: the base class of a script. The stand-in game creates the
' script and calls DoTick, DoKeyDown and DoDraw where the hook would raise the events.
Public Class Script

    Public Event Tick As EventHandler
    Public Event KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
    Public Event PerFrameDrawing(ByVal sender As Object, ByVal e As GraphicsEventArgs)

    ' Game time in ms between two ticks
    Public Property Interval As Integer

    Private ReadOnly Screen As New Graphics()
    Private Shown As String = ""

    Public ReadOnly Property Player As Player
        Get
            Return World.Player
        End Get
    End Property

    ' Lets game time pass while the script waits
    Public Sub Wait(ByVal Duration As Integer)
        World.Advance(Duration)
    End Sub

    Public Function Exists(ByVal Thing As HandleObject) As Boolean
        Return (Thing IsNot Nothing AndAlso Thing.Exists)
    End Function

    Public Sub DoTick()
        RaiseEvent Tick(Me, EventArgs.Empty)
    End Sub

    Public Sub DoKeyDown()
        RaiseEvent KeyDown(Me, New KeyEventArgs())
    End Sub

    ' Draws a frame and prints its text when it differs from the last one
    Public Sub DoDraw()
        Screen.Frame = ""
        RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(Screen))
        If (Screen.Frame <> Shown And Screen.Frame <> "") Then
            Game.Print("screen" & Screen.Frame)
        End If
        Shown = Screen.Frame
    End Sub

End Class

' Stand-in for the game's script hook: what a drawing handler draws on
Public Class Graphics

    Friend Frame As String

    Public Sub DrawText(ByVal Text As String, ByVal Area As System.Drawing.RectangleF, ByVal TextFont As Font)
        Frame &= ", " & TextFont.Color.Name & ": " & String.Join(" / ", Text.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries))
    End Sub

End Class

Public Class GraphicsEventArgs
    Inherits EventArgs

    Public ReadOnly Property Graphics As Graphics

    Public Sub New(ByVal Screen As Graphics)
        Graphics = Screen
    End Sub

End Class

Public Class KeyEventArgs
    Inherits EventArgs
End Class
