' Stand-in for Microsoft SQL Server: the server's side of a Windows sign-in, an NTLM challenge in
' SPNEGO (MS-NLMP, RFC 4178). It is a plain stand-in of Windows sign-in: it takes the user name
' from the client's AUTHENTICATE message and checks no password.
Public Module Ntlm

    Private ReadOnly NtlmSignature As Byte() = Encoding.ASCII.GetBytes("NTLMSSP" & ChrW(0))
    Private ReadOnly NtlmMechanism As Byte() = {&H6, &HA, &H2B, &H6, &H1, &H4, &H1, &H82, &H37, &H2, &H2, &HA}

    ''' <summary>The SPNEGO NegTokenResp (accept-incomplete) carrying an NTLM CHALLENGE.</summary>
    Public Function Challenge(domain As String, computer As String) As Byte()
        Dim target As Byte() = Encoding.Unicode.GetBytes(domain)
        ' Target info: the AV pairs 2 (domain name) and 1 (computer name), then 0 (end).
        Dim info As New MemoryStream
        Dim ids As UShort() = {2, 1}
        Dim names As String() = {domain, computer}
        For i As Integer = 0 To 1
            Dim value As Byte() = Encoding.Unicode.GetBytes(names(i))
            info.Write(BitConverter.GetBytes(ids(i)))
            info.Write(BitConverter.GetBytes(CUShort(value.Length)))
            info.Write(value)
        Next
        info.Write(New Byte(3) {})
        Dim targetInfo As Byte() = info.ToArray()

        Dim message As New BinaryWriter(New MemoryStream)
        message.Write(NtlmSignature)
        message.Write(2)
        message.Write(CUShort(target.Length))
        message.Write(CUShort(target.Length))
        message.Write(56)
        message.Write(&HE2898235UI)
        Dim serverChallenge(7) As Byte
        Random.Shared.NextBytes(serverChallenge)
        message.Write(serverChallenge)
        message.Write(New Byte(7) {})
        message.Write(CUShort(targetInfo.Length))
        message.Write(CUShort(targetInfo.Length))
        message.Write(56 + target.Length)
        message.Write(New Byte() {6, 1, &HB1, &H1D, 0, 0, 0, 15})
        message.Write(target)
        message.Write(targetInfo)
        message.Flush()
        Dim ntlm As Byte() = DirectCast(message.BaseStream, MemoryStream).ToArray()

        Dim state As Byte() = Der(&HA0, Der(&HA, {1}))
        Dim mechanism As Byte() = Der(&HA1, NtlmMechanism)
        Dim token As Byte() = Der(&HA2, Der(&H4, ntlm))
        Return Der(&HA1, Der(&H30, state.Concat(mechanism).Concat(token).ToArray()))
    End Function

    ''' <summary>DOMAIN\user from the NTLM AUTHENTICATE message inside the client's token.</summary>
    Public Function AuthenticatedUser(token As Byte()) As String
        For i As Integer = 0 To token.Length - 12
            If token.Skip(i).Take(8).SequenceEqual(NtlmSignature) AndAlso BitConverter.ToInt32(token, i + 8) = 3 Then
                Return Field(token, i, 28) & "\" & Field(token, i, 36)
            End If
        Next
        Throw New InvalidDataException("No NTLM AUTHENTICATE message in the token.")
    End Function

    Private Function Field(token As Byte(), start As Integer, at As Integer) As String
        Return Encoding.Unicode.GetString(token, start + BitConverter.ToInt32(token, start + at + 4), BitConverter.ToUInt16(token, start + at))
    End Function

    Private Function Der(tag As Byte, content As Byte()) As Byte()
        Dim length As Byte()
        If content.Length < 128 Then
            length = {CByte(content.Length)}
        ElseIf content.Length < 256 Then
            length = {&H81, CByte(content.Length)}
        Else
            length = {&H82, CByte(content.Length >> 8), CByte(content.Length And 255)}
        End If
        Return {tag}.Concat(length).Concat(content).ToArray()
    End Function

End Module
