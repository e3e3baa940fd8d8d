''' <summary>
''' Reads an INI file of [Section] headers and Key=Value lines. Section and key names ignore case.
''' A missing file throws in New.
''' </summary>
Public Class INIReader

    Private myValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal fileName As String)
        Dim section As String = ""
        For Each line As String In IO.File.ReadAllLines(fileName, System.Text.Encoding.Default)
            line = line.Trim
            If line.StartsWith("[") And line.EndsWith("]") Then
                section = line.Substring(1, line.Length - 2).Trim
            ElseIf line.IndexOf("=") > 0 Then
                myValues(section & "|" & line.Substring(0, line.IndexOf("=")).Trim) = line.Substring(line.IndexOf("=") + 1).Trim
            End If
        Next
    End Sub

    Public Function ReadString(ByVal section As String, ByVal key As String, Optional ByVal defaultValue As String = "") As String
        Dim value As String = Nothing
        If myValues.TryGetValue(section & "|" & key, value) Then Return value
        Return defaultValue
    End Function

End Class
