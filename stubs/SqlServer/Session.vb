' Stand-in for Microsoft SQL Server: one client connection. It answers PRELOGIN, signs the client
' in (a SQL login, or a Windows login through NTLM), and runs SQL batches, sp_executesql calls and
' transaction-manager requests.
Imports System.Net.Sockets

Public Class Session
    Private Const ServerName As String = "SQLSTANDIN"
    Private ReadOnly myServer As Server
    Private ReadOnly myClient As TcpClient
    Private myTds As TdsStream
    Private myLoginDatabase As String = "master"
    Private myPendingDatabase As String = ""
    Private myTransactionId As Long

    Public Database As String = "master"
    Public Login As String = ""
    Public WindowsLogin As Boolean
    Public Transaction As SqliteTransaction
    Public LastIdentity As Object = DBNull.Value
    Public FmtOnly, NoBrowseTable As Boolean

    Public Sub New(server As Server, client As TcpClient)
        myServer = server
        myClient = client
    End Sub

    Public Sub Run()
        SyncLock myServer.Sessions
            myServer.Sessions.Add(Me)
        End SyncLock
        Try
            myTds = New TdsStream(myClient.GetStream())
            Do
                Dim type, status As Byte
                Dim message As Byte() = myTds.ReadMessage(type, status)
                If message Is Nothing Then Exit Do
                If (status And 8) <> 0 Then Reset()
                If type = &H12 Then
                    myTds.WriteMessage(4, PreloginReply())
                    Continue Do
                End If
                Dim reply As New TokenWriter
                Select Case type
                    Case &H10
                        Login7(message, reply)
                    Case &H11
                        CompleteLogin(Ntlm.AuthenticatedUser(message), "", myPendingDatabase, True, reply)
                    Case &H1
                        Batch(message, reply)
                    Case &H3
                        Rpc(message, reply)
                    Case &HE
                        ' A message of any other type, an attention signal (type 6) among them,
                        ' gets an empty reply here, whereas SQL Server answers an attention with a
                        ' DONE token that acknowledges it.
                        TransactionRequest(message, reply)
                End Select
                myTds.WriteMessage(4, reply.ToArray())
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            EndTransaction(False)
            SyncLock myServer.Sessions
                myServer.Sessions.Remove(Me)
            End SyncLock
            myClient.Close()
        End Try
    End Sub

    ''' <summary>The reset-connection flag of a pooled connection: the session starts over.</summary>
    Private Sub Reset()
        EndTransaction(False)
        Database = myLoginDatabase
        FmtOnly = False
        NoBrowseTable = False
    End Sub

    ''' <summary>Lets go of the database: the open transaction is rolled back.</summary>
    Public Sub EndTransaction(commit As Boolean)
        If Transaction Is Nothing Then Return
        Dim connection As SqliteConnection = Transaction.Connection
        If commit Then Transaction.Commit() Else Transaction.Rollback()
        Transaction = Nothing
        connection.Dispose()
    End Sub

    Private Function PreloginReply() As Byte()
        ' VERSION, ENCRYPTION (not supported), INSTOPT, THREADID, MARS, then the terminator: option i is token i.
        Dim options As Byte()() = {New Byte() {10, 50, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim reply As New List(Of Byte)
        Dim data As New List(Of Byte)
        Dim offset As Integer = options.Length * 5 + 1
        For token As Integer = 0 To options.Length - 1
            reply.AddRange({CByte(token), CByte(offset >> 8), CByte(offset And 255), 0, CByte(options(token).Length)})
            data.AddRange(options(token))
            offset += options(token).Length
        Next
        reply.Add(&HFF)
        reply.AddRange(data)
        Return reply.ToArray()
    End Function

    Private Sub Login7(message As Byte(), reply As TokenWriter)
        Dim text As Func(Of Integer, String) = Function(at) Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, at), BitConverter.ToUInt16(message, at + 2) * 2)
        Dim catalog As String = text(68)
        Dim sspiLength As Integer = BitConverter.ToUInt16(message, 80)
        If sspiLength > 0 Then
            ' A Windows login: answer the client's NTLM NEGOTIATE with a CHALLENGE.
            myPendingDatabase = catalog
            Dim challenge As Byte() = Ntlm.Challenge(Environment.UserDomainName.ToUpperInvariant(), Environment.MachineName.ToUpperInvariant())
            reply.Write(CByte(&HED))
            reply.Write(CUShort(challenge.Length))
            reply.Write(challenge)
            Return
        End If
        ' The password's bytes are XORed with A5 and have their nibbles swapped.
        Dim start As Integer = BitConverter.ToUInt16(message, 44)
        Dim password(BitConverter.ToUInt16(message, 46) * 2 - 1) As Byte
        For i As Integer = 0 To password.Length - 1
            Dim b As Integer = message(start + i) Xor &HA5
            password(i) = CByte(((b And 15) << 4) Or (b >> 4))
        Next
        CompleteLogin(text(40), Encoding.Unicode.GetString(password), catalog, False, reply)
    End Sub

    Private Sub CompleteLogin(user As String, password As String, catalog As String, windows As Boolean, reply As TokenWriter)
        Dim defaultDatabase As String = myServer.CheckLogin(user, password, windows)
        If defaultDatabase Is Nothing Then
            reply.WriteMessageToken(&HAA, 18456, 14, "Login failed for user '" & user & "'.", ServerName)
            reply.WriteDone(&HFD, TokenWriter.DoneError, 0, 0)
            Return
        End If
        If catalog.Length = 0 Then catalog = defaultDatabase
        If Not myServer.MayOpen(user, windows, catalog) Then
            reply.WriteMessageToken(&HAA, 4060, 11, "Cannot open database """ & catalog & """ requested by the login. The login failed.", ServerName)
            reply.WriteDone(&HFD, TokenWriter.DoneError, 0, 0)
            Return
        End If
        Login = user
        WindowsLogin = windows
        myLoginDatabase = myServer.CanonicalName(catalog)
        Database = myLoginDatabase
        reply.WriteToken(&HAD, Sub(w)
                                   w.Write(CByte(1))
                                   ' TDS 7.4 is named whatever version the client's LOGIN7 asked
                                   ' for, where SQL Server answers with a version that both sides
                                   ' support.
                                   w.Write(New Byte() {&H74, 0, 0, 4})
                                   w.WriteBVarChar("Microsoft SQL Server")
                                   w.Write(New Byte() {10, 50, 0, 0})
                               End Sub)
        reply.WriteEnvChange(1, Database, "master")
        reply.WriteEnvChangeBytes(7, Server.Collation, New Byte() {})
        ' The packet size is fixed at 4096 and the size the client asked for in LOGIN7 is ignored,
        ' while SQL Server takes the client's size within its limits.
        reply.WriteEnvChange(4, "4096", "4096")
        reply.WriteDone(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>Skips ALL_HEADERS, whose first four bytes are its total length.</summary>
    Private Shared Function AfterHeaders(message As Byte()) As Integer
        Return BitConverter.ToInt32(message, 0)
    End Function

    Private Sub Batch(message As Byte(), reply As TokenWriter)
        Dim start As Integer = AfterHeaders(message)
        Dim sql As String = Encoding.Unicode.GetString(message, start, message.Length - start)
        myServer.Execute(Me, sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), reply, False)
        reply.WriteDone(&HFD, 0, 0, 0)
    End Sub

    ''' <summary>An RPC call of sp_executesql (0xFFFF, then procedure id 10, then the option flags):
    ''' the statement, its parameter list, then the parameters.</summary>
    Private Sub Rpc(message As Byte(), reply As TokenWriter)
        Dim reader As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        ' The six bytes skipped are the 0xFFFF, the procedure id and the option flags; the id is
        ' never checked and a call by procedure name is not read, so every RPC runs as
        ' sp_executesql, unlike SQL Server, which runs the procedure the call names.
        reader.BaseStream.Position = AfterHeaders(message) + 6
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While reader.BaseStream.Position < reader.BaseStream.Length
            Dim name As New String(reader.ReadChars(reader.ReadByte()))
            ' The parameter's status flags are skipped, so an output parameter gets no RETURNVALUE
            ' token back, as SQL Server would send.
            reader.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, TdsValues.ReadParameter(reader)))
        End While
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each value As KeyValuePair(Of String, Object) In values.Skip(2)
            parameters(value.Key) = value.Value
        Next
        Dim ok As Boolean = myServer.Execute(Me, CStr(values(0).Value), parameters, reply, True)
        reply.Write(CByte(&H79))
        reply.Write(If(ok, 0, -6))
        reply.WriteDone(&HFE, If(ok, 0, TokenWriter.DoneError), &HE0, 0)
    End Sub

    ''' <summary>BeginTransaction (5), Commit (7) and Rollback (8) of SqlClient.</summary>
    Private Sub TransactionRequest(message As Byte(), reply As TokenWriter)
        Dim request As Integer = BitConverter.ToUInt16(message, AfterHeaders(message))
        Dim descriptor As Byte() = BitConverter.GetBytes(myTransactionId)
        Select Case request
            Case 5
                EndTransaction(False)
                Dim connection As SqliteConnection = myServer.Open(Database)
                ' The isolation level that the request carries is ignored here, where SQL Server
                ' applies it to the new transaction.
                Transaction = connection.BeginTransaction(deferred:=True)
                myTransactionId += 1
                reply.WriteEnvChangeBytes(8, BitConverter.GetBytes(myTransactionId), New Byte() {})
            Case 7, 8
                EndTransaction(request = 7)
                reply.WriteEnvChangeBytes(CByte(If(request = 7, 9, 10)), New Byte() {}, descriptor)
        End Select
        reply.WriteDone(&HFD, 0, 0, 0)
    End Sub

    Public Sub WriteError(reply As TokenWriter, number As Integer, text As String)
        reply.WriteMessageToken(&HAA, number, 16, text, ServerName)
    End Sub

End Class
