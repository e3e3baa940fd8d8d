Imports System.Reflection

''' <summary>Runs a job that opens a modal window (a message box, a folder dialog), hands the window
''' to the test once it is open, and closes it.</summary>
Public Module ModalDialogs

    ''' <summary>Runs the job; returns the text of the message box that it showed, or Nothing.</summary>
    Public Function MessageBoxText(job As Action) As String
        Dim text As String = Nothing
        WhileModal(job, Sub(window)
                            text = CStr(window.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(window))
                            window.Close()
                        End Sub)
        Return text
    End Function

    Public Sub WhileModal(job As Action, handle As Action(Of Form))
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   Dim window As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Modal AndAlso f.Visible)
                                   If window Is Nothing Then Return
                                   timer.Stop()
                                   handle(window)
                               End Sub
        timer.Start()
        Try
            job()
        Finally
            timer.Dispose()
        End Try
    End Sub

    ''' <summary>Clicks a control the way a user does, whether or not it can take the focus.</summary>
    Public Sub ClickOn(control As Control)
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(control, {EventArgs.Empty})
    End Sub

End Module
