Public Module Globals

    ''' <summary>
    ''' Appends a timestamped line to Logg.log in the application's folder. Failures to write the
    ''' log are swallowed, so logging never breaks the caller.
    ''' </summary>
    Public Sub Logg(ByVal message As String)
        Try
            My.Computer.FileSystem.WriteAllText(My.Application.Info.DirectoryPath & "\Logg.log", Now() & " " & Now.Millisecond & vbTab & message & vbCrLf & vbCrLf, True)
        Catch ex As Exception

        End Try
    End Sub

End Module
