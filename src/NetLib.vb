''' <summary>
''' Fetches a URL's response body as text in an encoding the caller chooses, and wraps any request
''' or read failure in NetLibException. It also removes markup from HTML text with a regular
''' expression.
''' </summary>
Public Class NetLib

    Public Function ReadPage(ByVal url As String, ByVal encodingType As System.Text.Encoding) As String
        Try
            Dim req As System.Net.WebRequest = System.Net.WebRequest.Create(url)
            Dim Resp As System.Net.WebResponse = req.GetResponse()
            Dim Stream As System.IO.Stream = Resp.GetResponseStream()
            Dim Reader As New System.IO.StreamReader(Stream, encodingType)
            Dim Html As String = Reader.ReadToEnd()
            Reader.Close()
            Resp.Close()
            Return Html
        Catch ex As Exception
            Throw New NetLibException("An error occured while trying to send an HTTP-request!", ex)
        End Try
    End Function

    Public Shared Function StripHtmlTags(ByVal html As String) As String
        ' The lazy pattern matches from each "<" to the nearest ">", newlines included, so
        ' "<b>hi</b>" becomes "hi". A "<" with no later ">" is kept.
        Return System.Text.RegularExpressions.Regex.Replace(html, "<(.|\n)*?>", String.Empty)
    End Function

    Public Class NetLibException
        Inherits System.Exception
        Public Sub New(ByVal message As String, ByVal InnerException As System.Exception)
            MyBase.New(message, InnerException)
        End Sub
    End Class
End Class
