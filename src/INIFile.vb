''' <summary>
''' Reads the settings of an INI file: [Section] lines, then Key=Value lines. Lines that start
''' with ; are comments.
''' </summary>
Public Class INIFile

    Private Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal FileName As String)
        Dim Section As String = ""
        Dim Line As String

        For Each Line In IO.File.ReadAllLines(FileName)
            Line = Line.Trim()
            If (Line.StartsWith("[") And Line.EndsWith("]")) Then
                Section = Line.Substring(1, Line.Length - 2).Trim()
            ElseIf (Line.Contains("=") And Not Line.StartsWith(";")) Then
                Values(Section & "]" & Line.Substring(0, Line.IndexOf("=")).Trim()) = Line.Substring(Line.IndexOf("=") + 1).Trim()
            End If
        Next
    End Sub

    ' Gives Nothing for a key that the section does not hold
    Public Function GetValue(ByVal Section As String, ByVal Key As String) As String
        GetValue = Nothing
        Values.TryGetValue(Section & "]" & Key, GetValue)
    End Function

End Class
