' Stand-in for Microsoft SQL Server: TDS packets, and the tokens of a server's replies, laid out as
' the public MS-TDS specification describes them.

''' <summary>Reads and writes whole TDS messages over a stream.</summary>
Public Class TdsStream
    Private ReadOnly myStream As Stream
    Public PacketSize As Integer = 4096

    Public Sub New(stream As Stream)
        myStream = stream
    End Sub

    ''' <summary>Reads one message; Nothing when the client has gone.</summary>
    Public Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim message As New MemoryStream
        Dim first As Boolean = True
        Do
            Dim header(7) As Byte
            If Not ReadExactly(header) Then Return Nothing
            If first Then
                type = header(0)
                status = header(1)
                first = False
            End If
            Dim payload(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadExactly(payload) Then Return Nothing
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buffer As Byte()) As Boolean
        Dim read As Integer = 0
        While read < buffer.Length
            Dim n As Integer = myStream.Read(buffer, read, buffer.Length - read)
            If n <= 0 Then Return False
            read += n
        End While
        Return True
    End Function

    Public Sub WriteMessage(type As Byte, data As Byte())
        Dim offset As Integer = 0
        Dim packetId As Byte = 1
        Do
            Dim size As Integer = Math.Min(PacketSize - 8, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = type
            packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And 255)
            ' Bytes 4 and 5, the SPID, stay zero, where SQL Server puts the session's process id
            ' there.
            packet(6) = packetId
            Array.Copy(data, offset, packet, 8, size)
            myStream.Write(packet, 0, packet.Length)
            packetId = CByte((packetId + 1) And 255)
            offset += size
            If last Then Exit Do
        Loop
        myStream.Flush()
    End Sub
End Class

''' <summary>Builds the token stream of one reply.</summary>
Public Class TokenWriter
    Inherits BinaryWriter

    Public Const DoneMore As Integer = 1, DoneError As Integer = 2, DoneCount As Integer = &H10

    Public Sub New()
        MyBase.New(New MemoryStream, Encoding.Unicode)
    End Sub

    Public Function ToArray() As Byte()
        Flush()
        Return DirectCast(BaseStream, MemoryStream).ToArray()
    End Function

    Public Sub WriteBVarChar(text As String)
        Write(CByte(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    Public Sub WriteUsVarChar(text As String)
        Write(CUShort(text.Length))
        Write(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>Writes a token whose body is preceded by its USHORT length.</summary>
    Public Sub WriteToken(token As Byte, body As Action(Of TokenWriter))
        Dim inner As New TokenWriter
        body(inner)
        Dim bytes As Byte() = inner.ToArray()
        Write(token)
        Write(CUShort(bytes.Length))
        Write(bytes)
    End Sub

    Public Sub WriteEnvChange(type As Byte, newValue As String, oldValue As String)
        WriteToken(&HE3, Sub(w)
                             w.Write(type)
                             w.WriteBVarChar(newValue)
                             w.WriteBVarChar(oldValue)
                         End Sub)
    End Sub

    Public Sub WriteEnvChangeBytes(type As Byte, newValue As Byte(), oldValue As Byte())
        WriteToken(&HE3, Sub(w)
                             w.Write(type)
                             w.Write(CByte(newValue.Length))
                             w.Write(newValue)
                             w.Write(CByte(oldValue.Length))
                             w.Write(oldValue)
                         End Sub)
    End Sub

    Public Sub WriteMessageToken(token As Byte, number As Integer, severity As Byte, text As String, serverName As String)
        WriteToken(token, Sub(w)
                              w.Write(number)
                              ' The state is always 1, and below it the line number is always 1
                              ' and the procedure name empty, where SQL Server reports the real
                              ' state, procedure and line.
                              w.Write(CByte(1))
                              w.Write(severity)
                              w.WriteUsVarChar(text)
                              w.WriteBVarChar(serverName)
                              w.WriteBVarChar("")
                              w.Write(1)
                          End Sub)
    End Sub

    Public Sub WriteDone(token As Byte, status As Integer, command As Integer, rowCount As Long)
        Write(token)
        Write(CUShort(status))
        Write(CUShort(command))
        Write(rowCount)
    End Sub
End Class
