' Stand-in for the game's script hook: the natives the script calls, answered from the
' stand-in's state.
Namespace Native

    Public Class [Function]

        Public Shared Function [Call](Of T)(ByVal Name As String, ByVal ParamArray Arguments() As Object) As T
            If (Name = "PLAYER_HAS_GREYED_OUT_STARS") Then Return CType(CObj(If(World.Player.HasGreyedOutStars, 1, 0)), T)
            If (Name = "IS_PLAYER_BEING_ARRESTED") Then Return CType(CObj(World.Player.IsBeingArrested), T)
            Throw New NotSupportedException(Name)
        End Function

        Public Shared Sub [Call](ByVal Name As String, ByVal ParamArray Arguments() As Object)
            If (Name <> "SAY_AMBIENT_SPEECH") Then Throw New NotSupportedException(Name)
            Game.Print(Arguments(0).ToString() & " says " & Arguments(1).ToString())
        End Sub

    End Class

End Namespace
