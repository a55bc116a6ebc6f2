' Part of the SQL Server stand-in: the server's half of an SSPI login, NTLM inside SPNEGO. It
' answers the client's NEGOTIATE with a CHALLENGE and lets the AUTHENTICATE in unchecked.
Public Module Ntlm

    ''' <summary>
    ''' A SPNEGO NegTokenResp (accept-incomplete, mechanism NTLM) holding a CHALLENGE that answers
    ''' the NEGOTIATE inside the client's token.
    ''' </summary>
    Public Function SpnegoChallenge(clientToken As Byte()) As Byte()
        Dim flags As UInteger = &H1UI Or &H200UI Or &H8000UI Or &H80000UI Or &H20000000UI Or &H80000000UI
        Dim at As Integer = IndexOf(clientToken, Encoding.ASCII.GetBytes("NTLMSSP" & vbNullChar))
        If at >= 0 AndAlso clientToken.Length >= at + 16 Then flags = BitConverter.ToUInt32(clientToken, at + 12) And &HE2088235UI
        flags = flags Or &H4UI Or &H10000UI Or &H800000UI

        ' The target name and the other names written below are fixed strings in this stub,
        ' whereas a real SQL Server host puts its own domain and computer names in the CHALLENGE.
        Dim target As Byte() = Encoding.Unicode.GetBytes("LOCAL")
        Dim info As New MemoryStream
        Dim i As New BinaryWriter(info)
        For Each pair As KeyValuePair(Of Short, Byte()) In {
                New KeyValuePair(Of Short, Byte())(2, target),
                New KeyValuePair(Of Short, Byte())(1, Encoding.Unicode.GetBytes("SQLSERVER")),
                New KeyValuePair(Of Short, Byte())(4, Encoding.Unicode.GetBytes("local")),
                New KeyValuePair(Of Short, Byte())(3, Encoding.Unicode.GetBytes("localhost")),
                New KeyValuePair(Of Short, Byte())(7, BitConverter.GetBytes(Date.UtcNow.ToFileTimeUtc())),
                New KeyValuePair(Of Short, Byte())(0, New Byte() {})}
            i.Write(pair.Key)
            i.Write(CShort(pair.Value.Length))
            i.Write(pair.Value)
        Next

        Dim challenge As New MemoryStream
        Dim w As New BinaryWriter(challenge)
        w.Write(Encoding.ASCII.GetBytes("NTLMSSP" & vbNullChar))
        w.Write(2)
        w.Write(CShort(target.Length)) : w.Write(CShort(target.Length)) : w.Write(56)
        w.Write(flags)
        Dim nonce(7) As Byte
        Dim random As New Random()
        random.NextBytes(nonce)
        w.Write(nonce)
        w.Write(0L)
        w.Write(CShort(info.Length)) : w.Write(CShort(info.Length)) : w.Write(56 + target.Length)
        w.Write(New Byte() {6, 1, &HB1, &H1D, 0, 0, 0, 15})
        w.Write(target)
        w.Write(info.ToArray())

        Dim ntlmOid As Byte() = {&H6, &HA, &H2B, &H6, &H1, &H4, &H1, &H82, &H37, &H2, &H2, &HA}
        Dim body As Byte() = Der(&HA0, {&HA, 1, 1}).Concat(Der(&HA1, ntlmOid)).Concat(Der(&HA2, Der(&H4, challenge.ToArray()))).ToArray()
        Return Der(&HA1, Der(&H30, body))
    End Function

    Private Function Der(tag As Byte, content As Byte()) As Byte()
        Dim length As Byte()
        If content.Length < &H80 Then
            length = {CByte(content.Length)}
        ElseIf content.Length < &H100 Then
            length = {&H81, CByte(content.Length)}
        Else
            length = {&H82, CByte(content.Length >> 8), CByte(content.Length And &HFF)}
        End If
        Return {tag}.Concat(length).Concat(content).ToArray()
    End Function

    Private Function IndexOf(data As Byte(), pattern As Byte()) As Integer
        For start As Integer = 0 To data.Length - pattern.Length
            If Enumerable.Range(0, pattern.Length).All(Function(k) data(start + k) = pattern(k)) Then Return start
        Next
        Return -1
    End Function
End Module
