' Stand-in for the game's script hook: game time, texts, fades, keys, the waypoint and the phone.
' It prints what the player would see, stamped with the game time.
Public Class Game

    Public Shared Property GameTime As Integer
    ' Where the stand-in prints; the stand-in game sets it
    Public Shared Out As IO.TextWriter = Console.Out
    ' The game key held down while the stand-in game raises KeyDown, -1 for none
    Public Shared PressedKey As Integer = -1
    Public Shared Waypoint As Blip

    Public Shared Sub Print(ByVal Text As String)
        Out.WriteLine("[" & (GameTime / 1000).ToString("0.0", Globalization.CultureInfo.InvariantCulture) & "s] " & Text)
    End Sub

    Public Shared Sub DisplayText(ByVal Text As String)
        Print("text: " & Text)
    End Sub

    Public Shared Sub DisplayText(ByVal Text As String, ByVal Duration As Integer)
        DisplayText(Text)
    End Sub

    Public Shared Sub FadeScreenOut(ByVal Duration As Integer)
        Print("screen fades out")
    End Sub

    Public Shared Sub FadeScreenIn(ByVal Duration As Integer)
        Print("screen fades in")
    End Sub

    Public Shared Function IsGameKeyPressed(ByVal Key As GameKey) As Boolean
        Return (CInt(Key) = PressedKey)
    End Function

    Public Shared Function GetWaypoint() As Blip
        Return Waypoint
    End Function

    Public Shared Sub PlayPhoneKeypadTone(ByVal Number As Long)
        Print("phone keypad tone " & Number)
    End Sub

End Class
