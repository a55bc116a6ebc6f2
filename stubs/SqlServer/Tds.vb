' Part of the SQL Server stand-in: the TDS 7.4 side. PRELOGIN without encryption; LOGIN7 with SSPI
' (NTLM inside SPNEGO) or a SQL login, letting anyone in; SQL batches; RPC sp_executesql; attention;
' begin, commit and rollback of a transaction.
Imports System.Net.Sockets
Imports System.Text.RegularExpressions

Public Class TdsSession
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly db As Database
    Private packetSize As Integer = 4096
    Private database As String = "master"
    Private transaction As Byte()
    Private Shared lastTransaction As Long

    Public Sub New(client As TcpClient, db As Database)
        Me.client = client
        Me.stream = client.GetStream()
        Me.db = db
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Integer, status As Integer
                Dim payload As Byte() = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                Dim reply As New Tokens
                If (status And &H18) <> 0 Then reply.EnvChange(18, New Byte() {}, New Byte() {})
                Select Case type
                    Case &H12 : reply.PreLoginResponse()
                    Case &H10 : Login(payload, reply)
                    Case &H11 : LoginDone(reply)
                    Case &H1 : WriteResults(db.Execute(Encoding.Unicode.GetString(payload, HeadersLength(payload), payload.Length - HeadersLength(payload)), New Dictionary(Of String, Object)), reply)
                    Case &H3 : Rpc(payload, reply)
                    Case &H6 : reply.Done(&H20, 0, 0)
                    Case &HE : TransactionRequest(payload, reply)
                    Case Else : reply.ErrorMessage("Unsupported TDS packet type " & type) : reply.Done(2, 0, 0)
                End Select
                Send(reply.ToArray())
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException
        Catch ex As Exception
            Console.Error.WriteLine(ex)
        Finally
            If transaction IsNot Nothing Then db.Execute("ROLLBACK", New Dictionary(Of String, Object))
            client.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads packets up to the end of a message; gives Nothing once the client has gone.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim message As New MemoryStream
        Do
            Dim header As Byte() = ReadExactly(8)
            If header Is Nothing Then Return Nothing
            If message.Length = 0 Then type = header(0) : status = header(1)
            Dim body As Byte() = ReadExactly((CInt(header(2)) << 8 Or header(3)) - 8)
            If body Is Nothing Then Return Nothing
            message.Write(body, 0, body.Length)
            If (header(1) And 1) <> 0 Then Return message.ToArray()
        Loop
    End Function

    Private Function ReadExactly(count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(buffer, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return buffer
    End Function

    ''' <summary>
    ''' Sends a tabular-result message in packets of the agreed size.
    ''' </summary>
    Private Sub Send(data As Byte())
        Dim chunk As Integer = packetSize - 8
        Dim offset As Integer = 0
        Dim id As Byte = 1
        Do
            Dim size As Integer = Math.Min(chunk, data.Length - offset)
            Dim last As Boolean = offset + size >= data.Length
            Dim packet(size + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, 1, 0)
            packet(2) = CByte((size + 8) >> 8)
            packet(3) = CByte((size + 8) And &HFF)
            packet(6) = id
            Array.Copy(data, offset, packet, 8, size)
            stream.Write(packet, 0, packet.Length)
            offset += size
            id = CByte((id + 1) And &HFF)
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function HeadersLength(payload As Byte()) As Integer
        Return BitConverter.ToInt32(payload, 0)
    End Function

    Private Sub Login(payload As Byte(), reply As Tokens)
        packetSize = BitConverter.ToInt32(payload, 8)
        Dim name As String = Encoding.Unicode.GetString(payload, BitConverter.ToUInt16(payload, 68), 2 * BitConverter.ToUInt16(payload, 70))
        ' Any database name from the login is accepted and only echoed back in the ENVCHANGE, and
        ' every name reaches the same SQLite file. SQL Server, by contrast, refuses a login to a
        ' database it lacks.
        If name.Length > 0 Then database = name
        Dim sspiLength As Integer = BitConverter.ToUInt16(payload, 80)
        ' With no SSPI token, the LOGIN7 user name and password are never read and the login
        ' succeeds at once, where SQL Server would check them.
        If sspiLength = 0 Then
            LoginDone(reply)
        Else
            Dim token(sspiLength - 1) As Byte
            Array.Copy(payload, BitConverter.ToUInt16(payload, 78), token, 0, sspiLength)
            ' Only the challenge is answered here. The SSPI message that follows is handled by
            ' LoginDone in Run without its content being read, so no NTLM response is verified.
            reply.Sspi(Ntlm.SpnegoChallenge(token))
        End If
    End Sub

    Private Sub LoginDone(reply As Tokens)
        reply.LoginAck()
        reply.EnvChange(1, Tokens.BVarChar(database), Tokens.BVarChar("master"))
        reply.EnvChange(7, New Byte() {&H9, &H4, &HD0, &H0, &H34}, New Byte() {})
        reply.EnvChange(4, Tokens.BVarChar(packetSize.ToString()), Tokens.BVarChar("4096"))
        reply.Done(0, 0, 0)
    End Sub

    ''' <summary>
    ''' A transaction manager request: begin (5), commit (7) or rollback (8) hands on to SQLite, and
    ''' the ENVCHANGE gives the new transaction descriptor or ends it.
    ''' </summary>
    Private Sub TransactionRequest(payload As Byte(), reply As Tokens)
        Dim request As Integer = BitConverter.ToUInt16(payload, HeadersLength(payload))
        Dim statement As String = If(request = 5, "BEGIN", If(request = 7, "COMMIT", If(request = 8, "ROLLBACK", Nothing)))
        Dim failed As String = If(statement Is Nothing, "Unsupported transaction request " & request, db.Execute(statement, New Dictionary(Of String, Object))(0).ErrorMessage)
        If failed IsNot Nothing Then
            reply.ErrorMessage(failed)
            reply.Done(2, 0, 0)
            Return
        End If
        If request = 5 Then
            ' Descriptors count up across all sessions, but the SQLite transaction is shared. A
            ' second session's BEGIN while one transaction is open fails with SQLite's error about
            ' a transaction within a transaction, where SQL Server would give each session its
            ' own.
            transaction = BitConverter.GetBytes(Threading.Interlocked.Increment(lastTransaction))
            reply.EnvChange(8, transaction, New Byte() {})
        Else
            reply.EnvChange(CByte(If(request = 7, 9, 10)), New Byte() {}, If(transaction, New Byte() {}))
            transaction = Nothing
        End If
        reply.Done(0, 0, 0)
    End Sub

    ''' <summary>
    ''' sp_executesql: the statement, the declarations (not needed), then the named values.
    ''' </summary>
    Private Sub Rpc(payload As Byte(), reply As Tokens)
        Dim r As New BinaryReader(New MemoryStream(payload))
        r.ReadBytes(HeadersLength(payload))
        Dim nameLength As Integer = r.ReadUInt16()
        ' The procedure name or number is skipped, so any RPC runs its first parameter as the
        ' statement, the way sp_executesql does, rather than calling the named procedure.
        If nameLength = &HFFFF Then r.ReadUInt16() Else r.ReadBytes(2 * nameLength)
        r.ReadUInt16()
        Dim values As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            r.ReadByte()
            values.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Dim parameters As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        For Each p As KeyValuePair(Of String, Object) In values.Skip(2)
            parameters(p.Key) = p.Value
        Next
        WriteResults(db.Execute(CStr(values(0).Value), parameters), reply)
    End Sub

    ''' <summary>
    ''' One parameter's TYPE_INFO and value, for the types SqlClient sends.
    ''' </summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type As Integer = r.ReadByte()
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H6A, &H6C
                r.ReadByte()
                Dim scale As Integer = 0
                If type = &H6A OrElse type = &H6C Then r.ReadByte() : scale = r.ReadByte()
                Dim length As Integer = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(length)
                Select Case type
                    Case &H26 : Return If(length = 1, data(0), If(length = 2, BitConverter.ToInt16(data, 0), If(length = 4, BitConverter.ToInt32(data, 0), BitConverter.ToInt64(data, 0))))
                    Case &H68 : Return data(0) <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(data, 0)), BitConverter.ToDouble(data, 0))
                    Case &H6F
                        If length = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(data, 0)).AddMinutes(BitConverter.ToUInt16(data, 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(data, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(data, 4) / 0.3))
                    Case Else
                        Dim mantissa(15) As Byte
                        Array.Copy(data, 1, mantissa, 0, length - 1)
                        Return New Decimal(BitConverter.ToInt32(mantissa, 0), BitConverter.ToInt32(mantissa, 4), BitConverter.ToInt32(mantissa, 8), data(0) = 0, CByte(scale))
                End Select
            Case &HE7, &HEF, &HA7, &HAF
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim length As Integer = r.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.GetEncoding(1252).GetString(data))
            Case &H63, &H23
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length As Integer = r.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Dim data As Byte() = r.ReadBytes(length)
                Return If(type = &H63, Encoding.Unicode.GetString(data), Encoding.GetEncoding(1252).GetString(data))
        End Select
        ' This exception is not turned into an error token. It leaves Rpc, Run's general Catch
        ' writes it to standard error, and the connection is closed, where SQL Server would answer
        ' with an error and keep the session.
        Throw New NotSupportedException("TDS parameter type " & type)
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream
        Do
            Dim chunk As Integer = r.ReadInt32()
            If chunk = 0 Then Return data.ToArray()
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
    End Function

    Private Shared Sub WriteResults(results As List(Of StatementResult), reply As Tokens)
        If results.Count = 0 Then reply.Done(0, 0, 0)
        For i As Integer = 0 To results.Count - 1
            Dim result As StatementResult = results(i)
            Dim more As Integer = If(i < results.Count - 1, 1, 0)
            If result.ErrorMessage IsNot Nothing Then
                reply.ErrorMessage(result.ErrorMessage)
                reply.Done(2, result.Command, 0)
            ElseIf result.Columns IsNot Nothing Then
                reply.Rows(result.Columns, result.Rows)
                reply.Done(more Or &H10, result.Command, result.Count)
            Else
                reply.Done(more Or If(result.Command > &HC1, &H10, 0), result.Command, result.Count)
            End If
        Next
    End Sub
End Class

''' <summary>
''' Builds the token stream of one reply.
''' </summary>
Public Class Tokens
    Private ReadOnly data As New MemoryStream
    Private ReadOnly w As New BinaryWriter(data)

    Public Function ToArray() As Byte()
        Return data.ToArray()
    End Function

    Public Shared Function BVarChar(s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Private Sub WriteToken(token As Byte, body As Byte())
        w.Write(token)
        w.Write(CUShort(body.Length))
        w.Write(body)
    End Sub

    Public Sub PreLoginResponse()
        ' VERSION 16.0, ENCRYPTION 2 (not supported), INSTOPT, THREADID (empty), MARS off.
        w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF,
                            16, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Public Sub Sspi(token As Byte())
        WriteToken(&HED, token)
    End Sub

    Public Sub LoginAck()
        Dim body As New MemoryStream
        body.WriteByte(1)
        body.Write(New Byte() {&H74, 0, 0, 4}, 0, 4)
        Dim name As Byte() = BVarChar("SQL Server stand-in")
        body.Write(name, 0, name.Length)
        body.Write(New Byte() {16, 0, 0, 0}, 0, 4)
        WriteToken(&HAD, body.ToArray())
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Dim binary As Boolean = type = 7 OrElse (type >= 8 AndAlso type <= 10) OrElse type = 18
        Dim lengths As Byte() = If(binary, {CByte(newValue.Length)}, New Byte() {})
        Dim oldLength As Byte() = If(binary, {CByte(oldValue.Length)}, New Byte() {})
        WriteToken(&HE3, {type}.Concat(lengths).Concat(newValue).Concat(oldLength).Concat(oldValue).ToArray())
    End Sub

    Public Sub Done(status As Integer, command As Integer, count As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(status))
        w.Write(CUShort(command))
        w.Write(count)
    End Sub

    Public Sub ErrorMessage(message As String)
        Dim body As New MemoryStream
        Dim b As New BinaryWriter(body, Encoding.Unicode)
        b.Write(50000)
        b.Write(CByte(1))
        b.Write(CByte(16))
        b.Write(CUShort(message.Length))
        b.Write(Encoding.Unicode.GetBytes(message))
        b.Write(BVarChar("stand-in"))
        b.Write(CByte(0))
        b.Write(1)
        WriteToken(&HAA, body.ToArray())
    End Sub

    Private Enum Kind
        Int
        BigInt
        Float
        DateTime
        NVarChar
    End Enum

    ''' <summary>
    ''' COLMETADATA and a ROW a row, each column typed to fit its values: int (bigint past Int32),
    ''' float, datetime for dates and date-shaped text, nvarchar(max) otherwise.
    ''' </summary>
    Public Sub Rows(columns As String(), values As List(Of Object()))
        Dim kinds(columns.Length - 1) As Kind
        For c As Integer = 0 To columns.Length - 1
            Dim column As Object() = values.Select(Function(row) row(c)).Where(Function(v) Not IsDBNull(v) AndAlso v IsNot Nothing).ToArray()
            ' Types come from the values, not from the column's declaration. A column that is all
            ' NULL, or a result with no rows, goes out as nvarchar(max), so GetInt32 on it throws,
            ' and text shaped like a date goes out as datetime. SQL Server types each column by
            ' its declaration.
            If column.Length = 0 OrElse Not column.All(AddressOf IsNumber) Then
                kinds(c) = If(column.Length > 0 AndAlso column.All(AddressOf IsDateLike), Kind.DateTime, Kind.NVarChar)
            ElseIf column.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse TypeOf v Is Boolean) Then
                kinds(c) = If(column.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue), Kind.Int, Kind.BigInt)
            Else
                kinds(c) = Kind.Float
            End If
        Next

        w.Write(CByte(&H81))
        w.Write(CUShort(columns.Length))
        For c As Integer = 0 To columns.Length - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case kinds(c)
                Case Kind.Int : w.Write(New Byte() {&H26, 4})
                Case Kind.BigInt : w.Write(New Byte() {&H26, 8})
                Case Kind.Float : w.Write(New Byte() {&H6D, 8})
                Case Kind.DateTime : w.Write(New Byte() {&H6F, 8})
                Case Kind.NVarChar : w.Write(New Byte() {&HE7, &HFF, &HFF, &H9, &H4, &HD0, &H0, &H34})
            End Select
            w.Write(BVarChar(columns(c)))
        Next

        For Each row As Object() In values
            w.Write(CByte(&HD1))
            For c As Integer = 0 To columns.Length - 1
                Dim v As Object = row(c)
                Dim isNull As Boolean = IsDBNull(v) OrElse v Is Nothing
                Select Case kinds(c)
                    Case Kind.Int, Kind.BigInt, Kind.Float, Kind.DateTime
                        If isNull Then
                            w.Write(CByte(0))
                        ElseIf kinds(c) = Kind.Int Then
                            w.Write(CByte(4)) : w.Write(If(TypeOf v Is Boolean, If(CBool(v), 1, 0), CInt(v)))
                        ElseIf kinds(c) = Kind.BigInt Then
                            w.Write(CByte(8)) : w.Write(CLng(v))
                        ElseIf kinds(c) = Kind.Float Then
                            w.Write(CByte(8)) : w.Write(CDbl(v))
                        Else
                            Dim d As Date = ToDate(v)
                            w.Write(CByte(8))
                            w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                            w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Kind.NVarChar
                        If isNull Then
                            w.Write(&HFFFFFFFFFFFFFFFFUL)
                        Else
                            Dim text As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                            w.Write(CULng(text.Length))
                            If text.Length > 0 Then w.Write(text.Length) : w.Write(text)
                            w.Write(0)
                        End If
                End Select
            Next
        Next
    End Sub

    Private Shared Function IsNumber(v As Object) As Boolean
        Return TypeOf v Is Long OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Byte OrElse
               TypeOf v Is Boolean OrElse TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal
    End Function

    Private Shared Function IsDateLike(v As Object) As Boolean
        Return TypeOf v Is Date OrElse (TypeOf v Is String AndAlso Regex.IsMatch(CStr(v), "^\d{4}-\d{2}-\d{2}( \d{2}:\d{2}(:\d{2}(\.\d+)?)?)?$"))
    End Function

    Private Shared Function ToDate(v As Object) As Date
        If TypeOf v Is Date Then Return CDate(v)
        Return Date.Parse(CStr(v), Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
