Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

''' <summary>
''' Both tests run their server in this process on a loopback port that is found to be free at run
''' time.
''' </summary>
Public Class NetworkTests

    ''' <summary>
    ''' Port 0 lets the system choose a free port; the listener is then stopped so the test can bind
    ''' that port itself.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = DirectCast(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    <Fact>
    Public Sub ReadPageReadsAServedPageInItsEncoding()
        Dim prefix As String = "http://127.0.0.1:" & FreePort() & "/"
        Using listener As New HttpListener
            listener.Prefixes.Add(prefix)
            listener.Start()
            ' The server answers exactly three requests, one for each ReadPage call below. Join
            ' waits for all three, so a call that never reached the server would leave the test
            ' waiting.
            Dim serve As New Threading.Thread(Sub()
                                                  For i As Integer = 1 To 3
                                                      Dim context As HttpListenerContext = listener.GetContext()
                                                      ' The latin1 path is served as ISO-8859-1 bytes and
                                                      ' the others as UTF-8. ReadPage decodes with the
                                                      ' encoding it is given, so each page reads back
                                                      ' intact.
                                                      Dim body As Byte() = If(context.Request.Url.AbsolutePath = "/latin1", Text.Encoding.GetEncoding("ISO-8859-1").GetBytes("<p>Välkommen</p>"), Text.Encoding.UTF8.GetBytes("<p>Välkommen åter</p>"))
                                                      ' The missing page still sends a body, but its 404
                                                      ' status makes ReadPage throw.
                                                      If context.Request.Url.AbsolutePath = "/missing" Then context.Response.StatusCode = 404
                                                      context.Response.OutputStream.Write(body, 0, body.Length)
                                                      context.Response.Close()
                                                  Next
                                              End Sub)
            serve.Start()
            Assert.Equal("<p>Välkommen åter</p>", New NetLib().ReadPage(prefix & "utf8", Text.Encoding.UTF8))
            Assert.Equal("<p>Välkommen</p>", New NetLib().ReadPage(prefix & "latin1", Text.Encoding.GetEncoding("ISO-8859-1")))
            Assert.Throws(Of NetLib.NetLibException)(Function() New NetLib().ReadPage(prefix & "missing", Text.Encoding.UTF8))
            serve.Join()
        End Using
        ' Each tag is dropped whole, including one whose attribute value spans a line feed; the
        ' text and the space between the tags remain.
        Assert.Equal("Hej du", NetLib.StripHtmlTags("<b class=""a" & vbLf & """>Hej</b> <i>du</i>"))
    End Sub

    <Fact>
    Public Sub RemotingClientReadsTheServersDataAndNotifiesIt()
        Dim channel As New TcpChannel(FreePort())
        ' The Finally below unregisters the channel, so it does not stay registered in the process
        ' after the test.
        ChannelServices.RegisterChannel(channel, False)
        Try
            Dim server As New RemotingServerMethods
            Dim notified As String = Nothing
            AddHandler server.Notify, Sub(message) notified = message
            ' Marshal publishes this very instance under "Kassa", so the client's calls reach the
            ' object that has the Notify handler attached.
            RemotingServices.Marshal(server, "Kassa")
            RemotingServerData.Status = "Running"

            Dim url As String = DirectCast(channel.ChannelData, ChannelDataStore).ChannelUris(0) & "/Kassa"
            Dim client As RemotingServerMethods = DirectCast(Activator.GetObject(GetType(RemotingServerMethods), url), RemotingServerMethods)
            ' The client must be a proxy, so its calls really go through the channel.
            Assert.True(RemotingServices.IsTransparentProxy(client))
            Assert.Equal("Running", client.Status)
            client.NotifyServer("Stäng kassan")
            Assert.Equal("Stäng kassan", notified)
            RemotingServices.Disconnect(server)
        Finally
            ChannelServices.UnregisterChannel(channel)
        End Try
    End Sub

End Class
