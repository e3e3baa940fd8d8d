' Exception whose message carries the failing SQL text in brackets after the message.
Imports System.Exception
Imports System.ArgumentException
Public Class DataException
    Inherits Exception

    Public Sub New(ByVal message As String, ByVal sql As String, ByVal InnerException As Exception)
        MyBase.New(message & " [" & sql & "]", InnerException)
    End Sub

End Class
