' Part of SqlServerStub, the stand-in for SQL Server written for this project's tests (see Program.vb).
' One client connection: TDS packets in and out, pre-login, login, SQL batches, RPC calls of
' sp_executesql, transaction manager requests and attention.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Friend Class TdsSession
    Private Const PktBatch As Byte = 1
    Private Const PktRpc As Byte = 3
    Private Const PktReply As Byte = 4
    Private Const PktAttention As Byte = 6
    Private Const PktTransaction As Byte = 14
    Private Const PktLogin7 As Byte = 16
    Private Const PktPrelogin As Byte = 18

    Private ReadOnly Client As TcpClient
    Private ReadOnly Spid As Integer
    Private Net As NetworkStream
    Private PacketSize As Integer = 4096
    Private PacketNumber As Byte = 0
    Private Runner As SqlRunner
    Private UserName As String = ""

    Private Class Message
        Public Type As Byte
        Public Status As Byte
        Public Data As Byte()
    End Class

    Public Sub New(ByVal client As TcpClient, ByVal spid As Integer)
        Me.Client = client
        Me.Spid = spid
    End Sub

    Public Sub Run()
        Try
            Client.NoDelay = True
            Net = Client.GetStream()
            Do
                Dim msg As Message = ReadMessage()
                If msg Is Nothing Then Exit Do
                If Not Handle(msg) Then Exit Do
            Loop
        Catch ex As IOException
            ' the client went away
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Log("spid " & Spid & ": " & ex.ToString())
        Finally
            If Runner IsNot Nothing Then Runner.Dispose()
            Client.Close()
            If Trace Then Log("spid " & Spid & " closed")
        End Try
    End Sub

    Private Function ReadFully(ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim got As Integer = 0
        While got < n
            Dim r As Integer = Net.Read(b, got, n - got)
            If r <= 0 Then Return Nothing
            got += r
        End While
        Return b
    End Function

    ''' <summary>One message: packets up to the one marked end-of-message.</summary>
    Private Function ReadMessage() As Message
        Do
            Dim msg As Message = Nothing
            Dim body As New MemoryStream()
            Do
                Dim header As Byte() = ReadFully(8)
                If header Is Nothing Then Return Nothing
                Dim length As Integer = (CInt(header(2)) << 8) Or header(3)
                If length < 8 Then Throw New InvalidDataException("bad packet length")
                If msg Is Nothing Then msg = New Message With {.Type = header(0), .Status = header(1)}
                If length > 8 Then
                    Dim part As Byte() = ReadFully(length - 8)
                    If part Is Nothing Then Return Nothing
                    body.Write(part, 0, part.Length)
                End If
                If (header(1) And &H2) <> 0 Then msg.Status = msg.Status Or CByte(&H2)
                If (header(1) And &H1) <> 0 Then Exit Do
            Loop
            msg.Data = body.ToArray()
            ' a message the client marked "ignore" is dropped
            If (msg.Status And &H2) = 0 Then Return msg
        Loop
    End Function

    ''' <summary>Sends a reply message, cut into packets of the agreed size.</summary>
    Private Sub Send(ByVal data As Byte())
        Dim room As Integer = PacketSize - 8
        Dim offset As Integer = 0
        Dim output As New MemoryStream()
        Do
            Dim n As Integer = Math.Min(room, data.Length - offset)
            Dim last As Boolean = offset + n >= data.Length
            PacketNumber = CByte((PacketNumber + 1) And &HFF)
            output.WriteByte(PktReply)
            output.WriteByte(If(last, CByte(1), CByte(0)))
            output.WriteByte(CByte((n + 8) >> 8))
            output.WriteByte(CByte((n + 8) And &HFF))
            output.WriteByte(CByte(Spid >> 8))
            output.WriteByte(CByte(Spid And &HFF))
            output.WriteByte(PacketNumber)
            output.WriteByte(0)
            output.Write(data, offset, n)
            offset += n
            If last Then Exit Do
        Loop
        Dim all As Byte() = output.ToArray()
        Net.Write(all, 0, all.Length)
        Net.Flush()
    End Sub

    ''' <returns>False when the connection is to be closed.</returns>
    Private Function Handle(ByVal msg As Message) As Boolean
        Select Case msg.Type
            Case PktPrelogin
                Send(PreloginReply())
                Return True
            Case PktLogin7
                Return Login(msg.Data)
            Case PktAttention
                ' The reply to the request was sent whole already, so only the acknowledgement is left.
                If Trace Then Log("spid " & Spid & " attention")
                Dim w As New TokenWriter()
                w.Done(TokenWriter.TokDone, TokenWriter.DoneAttn, 0, 0)
                Send(w.ToArray())
                Return True
        End Select

        Dim reply As New TokenWriter()
        If Runner Is Nothing Then
            reply.Message(True, 18456, 1, 14, "Login failed: the connection has not logged in.")
            reply.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
            Send(reply.ToArray())
            Return False
        End If
        ' The client asks for a reset (connection taken again from its pool): 0x08 resets all,
        ' 0x10 keeps the open transaction.
        If (msg.Status And &H18) <> 0 Then
            Runner.Reset((msg.Status And &H8) = 0)
            reply.EnvChangeBinary(18, New Byte() {}, New Byte() {})
        End If
        Try
            Dim r As New ByteReader(msg.Data)
            SkipAllHeaders(r)
            Select Case msg.Type
                Case PktBatch
                    Dim sql As String = Encoding.Unicode.GetString(msg.Data, r.Pos, msg.Data.Length - r.Pos)
                    If Trace Then Log("spid " & Spid & " batch: " & sql)
                    Runner.RunBatch(sql, New Dictionary(Of String, Object)(), reply, False)
                Case PktRpc
                    HandleRpc(r, reply)
                Case PktTransaction
                    HandleTransaction(r, reply)
                Case Else
                    reply.Message(True, 4002, 1, 16, "The stand-in does not handle TDS packets of type " & msg.Type & ".")
                    reply.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
            End Select
        Catch ex As InvalidDataException
            reply.Message(True, 4002, 1, 16, "The incoming tabular data stream (TDS) protocol stream is incorrect: " & ex.Message)
            reply.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
        Catch ex As NotSupportedException
            reply.Message(True, 4002, 1, 16, ex.Message)
            reply.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
        End Try
        Send(reply.ToArray())
        Return True
    End Function

    Private Shared Sub SkipAllHeaders(ByVal r As ByteReader)
        If r.Data.Length < 4 Then Return
        Dim total As Integer = BitConverter.ToInt32(r.Data, 0)
        ' TDS 7.2 and later start batches, RPC and transaction requests with ALL_HEADERS.
        If total >= 4 AndAlso total <= r.Data.Length Then r.Pos = total
    End Sub

    Private Shared Function PreloginReply() As Byte()
        ' options: VERSION, ENCRYPTION (2 = not supported), INSTOPT, THREADID, MARS, terminator
        Dim values As New List(Of Byte())
        values.Add(New Byte() {12, 0, &H7, &HD0, 0, 0})
        values.Add(New Byte() {2})
        values.Add(New Byte() {0})
        values.Add(New Byte() {})
        values.Add(New Byte() {0})
        Dim ms As New MemoryStream()
        Dim offset As Integer = values.Count * 5 + 1
        For i As Integer = 0 To values.Count - 1
            ms.WriteByte(CByte(i))
            ms.WriteByte(CByte(offset >> 8)) : ms.WriteByte(CByte(offset And &HFF))
            ms.WriteByte(CByte(values(i).Length >> 8)) : ms.WriteByte(CByte(values(i).Length And &HFF))
            offset += values(i).Length
        Next
        ms.WriteByte(&HFF)
        For Each v As Byte() In values
            ms.Write(v, 0, v.Length)
        Next
        Return ms.ToArray()
    End Function

    Private Function Login(ByVal d As Byte()) As Boolean
        Dim w As New TokenWriter()
        Dim r As New ByteReader(d)
        Dim field = Function(at As Integer) As String
                        r.Pos = at
                        Dim offset As Integer = r.U16()
                        Dim length As Integer = r.U16()
                        r.Pos = offset
                        Return r.Chars(length)
                    End Function
        Dim requestedSize As Integer = BitConverter.ToInt32(d, 8)
        UserName = field(40)
        Dim database As String = field(68)
        r.Pos = 44
        Dim pwOffset As Integer = r.U16()
        Dim pwLength As Integer = r.U16()
        Dim pw As Byte() = New Byte(pwLength * 2 - 1) {}
        For i As Integer = 0 To pw.Length - 1
            Dim b As Integer = d(pwOffset + i) Xor &HA5
            pw(i) = CByte(((b << 4) And &HF0) Or (b >> 4))
        Next
        Dim password As String = Encoding.Unicode.GetString(pw)
        If Trace Then Log("spid " & Spid & " login: user " & UserName & ", database '" & database & "', packet size " & requestedSize)

        ' A login with no user name, which is what integrated Windows authentication sends, is
        ' refused here, whereas SQL Server would go on to authenticate it through SSPI.
        If UserName = "" OrElse Not Catalog.CheckLogin(UserName, password) Then
            w.Message(True, 18456, 1, 14, "Login failed for user '" & UserName & "'.")
            w.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
            Send(w.ToArray())
            Return False
        End If
        If database = "" Then database = "master"
        Dim found As String = Catalog.FindDatabase(database)
        If found Is Nothing Then
            w.Message(True, 4060, 1, 11, "Cannot open database """ & database & """ requested by the login. The login failed.")
            w.Message(True, 18456, 1, 14, "Login failed for user '" & UserName & "'.")
            w.Done(TokenWriter.TokDone, TokenWriter.DoneError, 0, 0)
            Send(w.ToArray())
            Return False
        End If
        Runner = New SqlRunner(found)
        If requestedSize < 512 OrElse requestedSize > 32767 Then requestedSize = 4096

        w.EnvChange(1, found, "master")
        w.EnvChangeBinary(7, TokenWriter.Collation, New Byte() {})
        w.LoginAck()
        w.EnvChange(4, requestedSize.ToString(), "4096")
        w.Done(TokenWriter.TokDone, 0, 0, 0)
        Send(w.ToArray())
        PacketSize = requestedSize
        Return True
    End Function

    Private Sub HandleRpc(ByVal r As ByteReader, ByVal w As TokenWriter)
        Dim nameLength As Integer = r.U16()
        Dim procName As String
        If nameLength = &HFFFF Then
            Dim procId As Integer = r.U16()
            procName = If(procId = 10, "sp_executesql", "#" & procId)
        Else
            procName = r.Chars(nameLength)
        End If
        ' The RPC option flags are read and ignored, whereas SQL Server acts on them, for instance
        ' recompiling the plan when asked.
        r.U16() ' option flags
        Dim positional As New List(Of Object)
        Dim named As New Dictionary(Of String, Object)
        While Not r.AtEnd
            Dim first As Byte = r.Data(r.Pos)
            If first = &H80 OrElse first = &HFF OrElse first = &HFE Then Exit While ' next RPC of a batch: not used by the suite
            Dim name As String = r.BVarChar()
            ' Parameter status flags are ignored, so an output parameter gets no value sent back,
            ' whereas SQL Server returns a RETURNVALUE token for each one.
            r.U8() ' status flags
            Dim value As Object = ParamReader.ReadTypedValue(r)
            If name = "" Then
                positional.Add(value)
            Else
                named(name.TrimStart("@"c).ToLowerInvariant()) = value
            End If
        End While
        Dim tail As String = procName.ToLowerInvariant()
        If tail.Contains(".") Then tail = tail.Substring(tail.LastIndexOf("."c) + 1)
        ' Only sp_executesql is run here. Any other procedure name or ID, such as sp_prepare or
        ' sp_prepexec, gets error 2812, whereas SQL Server runs them.
        If tail <> "sp_executesql" Then
            w.Message(True, 2812, 62, 16, "Could not find stored procedure '" & procName & "'.")
            w.Done(TokenWriter.TokDoneProc, TokenWriter.DoneError, 0, 0)
            Return
        End If
        Dim statement As String = ""
        If positional.Count > 0 AndAlso positional(0) IsNot Nothing Then
            statement = CStr(positional(0))
        ElseIf named.ContainsKey("stmt") Then
            statement = CStr(named("stmt"))
        End If
        If Trace Then
            Dim shown As New StringBuilder()
            For Each kv In named
                shown.Append(" @" & kv.Key & "=" & If(kv.Value Is Nothing, "NULL", kv.Value.ToString()))
            Next
            Log("spid " & Spid & " sp_executesql: " & statement & " |" & shown.ToString())
        End If
        Dim ok As Boolean = Runner.RunBatch(statement, named, w, True)
        w.ReturnStatus(If(ok, 0, 1))
        w.Done(TokenWriter.TokDoneProc, If(ok, 0, TokenWriter.DoneError), 0, 0)
    End Sub

    Private Sub HandleTransaction(ByVal r As ByteReader, ByVal w As TokenWriter)
        Dim request As Integer = r.U16()
        If Trace Then Log("spid " & Spid & " transaction request " & request)
        Dim ok As Boolean = True
        Try
            Select Case request
                Case 5 ' begin
                    Runner.BeginTransaction(w)
                Case 7, 8 ' commit, rollback; a set flag begins the next transaction at once
                    If Not r.AtEnd Then r.BVarChar()
                    Dim flags As Integer = If(r.AtEnd, 0, r.U8())
                    If request = 7 Then Runner.CommitTransaction(w) Else Runner.RollbackTransaction(w)
                    If (flags And 1) <> 0 Then Runner.BeginTransaction(w)
                ' A save-point request is answered with success but creates no save point, unlike
                ' SQL Server.
                Case 9 ' save point: the suite does not use them
                Case Else
                    Throw New StubError(8509, "The stand-in does not handle distributed transactions.")
            End Select
        Catch ex As StubError
            w.Message(True, ex.Number, 1, 16, ex.Message)
            ok = False
        Catch ex As Data.Common.DbException
            w.Message(True, 50000, 1, 16, ex.Message)
            ok = False
        End Try
        w.Done(TokenWriter.TokDone, If(ok, 0, TokenWriter.DoneError), 0, 0)
    End Sub
End Class

''' <summary>Decodes a TYPE_INFO and the value that follows it, as SqlClient sends parameters.</summary>
Friend Module ParamReader
    Public Function ReadTypedValue(ByVal r As ByteReader) As Object
        Dim type As Byte = r.U8()
        Select Case type
            Case &H30 : Return CLng(r.U8())                     ' tinyint
            Case &H34 : Return CLng(BitConverter.ToInt16(r.Bytes(2), 0)) ' smallint
            Case &H38 : Return CLng(r.I32())                    ' int
            Case &H7F : Return r.I64()                          ' bigint
            Case &H32 : Return r.U8() <> 0                      ' bit
            Case &H3B : Return CDbl(BitConverter.ToSingle(r.Bytes(4), 0))
            Case &H3E : Return BitConverter.ToDouble(r.Bytes(8), 0)
            Case &H3D : Return ReadDateTime(r, 8)
            Case &H3A : Return ReadDateTime(r, 4)
            Case &H3C : Return ReadMoney(r, 8)
            Case &H7A : Return ReadMoney(r, 4)
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24          ' nullable fixed types: INTN BITN FLTN MONEYN DATETIMN GUID
                r.U8() ' maximum length
                Dim length As Integer = r.U8()
                If length = 0 Then Return Nothing
                Select Case type
                    Case &H26
                        Select Case length
                            Case 1 : Return CLng(r.U8())
                            Case 2 : Return CLng(BitConverter.ToInt16(r.Bytes(2), 0))
                            Case 4 : Return CLng(r.I32())
                            Case Else : Return r.I64()
                        End Select
                    Case &H68 : Return r.U8() <> 0
                    Case &H6D : Return If(length = 4, CDbl(BitConverter.ToSingle(r.Bytes(4), 0)), BitConverter.ToDouble(r.Bytes(8), 0))
                    Case &H6E : Return ReadMoney(r, length)
                    Case &H6F : Return ReadDateTime(r, length)
                    Case Else : Return New Guid(r.Bytes(16))
                End Select
            Case &H6A, &H6C ' decimal, numeric
                r.U8()
                r.U8() ' precision
                Dim scale As Byte = r.U8()
                Dim length As Integer = r.U8()
                If length = 0 Then Return Nothing
                Dim positive As Boolean = r.U8() = 1
                Dim mag As Byte() = r.Bytes(length - 1)
                Dim parts(3) As Integer
                ' Only the low 12 magnitude bytes are kept, so a numeric parameter whose value
                ' needs more than 96 bits loses its high part, whereas SQL Server keeps all 38
                ' digits.
                For i As Integer = 0 To Math.Min(mag.Length, 12) - 1
                    parts(i \ 4) = parts(i \ 4) Or (CInt(mag(i)) << (8 * (i Mod 4)))
                Next
                Return New Decimal(parts(0), parts(1), parts(2), Not positive, scale)
            Case &H28 ' date
                Dim length As Integer = r.U8()
                If length = 0 Then Return Nothing
                Return ReadDays(r)
            Case &H29, &H2A, &H2B ' time, datetime2, datetimeoffset
                Dim scale As Integer = r.U8()
                Dim length As Integer = r.U8()
                If length = 0 Then Return Nothing
                Dim timeLength As Integer = If(scale <= 2, 3, If(scale <= 4, 4, 5))
                Dim raw As Byte() = r.Bytes(timeLength)
                Dim units As Long = 0
                For i As Integer = timeLength - 1 To 0 Step -1
                    units = (units << 8) Or raw(i)
                Next
                Dim time As TimeSpan = TimeSpan.FromTicks(units * CLng(10 ^ (7 - scale)))
                If type = &H29 Then Return time.ToString()
                Dim d As Date = ReadDays(r).Add(time)
                If type = &H2B Then r.Skip(2) ' offset: the UTC time is kept
                Return d
            Case &HE7, &HEF, &HA7, &HAF ' nvarchar, nchar, varchar, char
                Dim maxLength As Integer = r.U16()
                r.Skip(5) ' collation
                Dim raw As Byte()
                If maxLength = &HFFFF Then
                    raw = r.Plp()
                Else
                    Dim length As Integer = r.U16()
                    raw = If(length = &HFFFF, Nothing, r.Bytes(length))
                End If
                Return DecodeText(type, raw)
            Case &HA5, &HAD ' varbinary, binary
                Dim maxLength As Integer = r.U16()
                If maxLength = &HFFFF Then Return r.Plp()
                Dim length As Integer = r.U16()
                Return If(length = &HFFFF, Nothing, r.Bytes(length))
            Case &H63, &H23, &H22 ' ntext, text, image
                r.I32()
                If type <> &H22 Then r.Skip(5)
                Dim length As Integer = r.I32()
                If length = -1 Then Return Nothing
                Dim raw As Byte() = r.Bytes(length)
                If type = &H22 Then Return raw
                Return DecodeText(If(type = &H63, CByte(&HE7), CByte(&HA7)), raw)
            ' Types not listed, such as xml, sql_variant and table-valued parameters, are refused
            ' here, though SQL Server accepts them.
            Case Else
                Throw New NotSupportedException("The stand-in does not handle parameters of TDS type 0x" & type.ToString("X2") & ".")
        End Select
    End Function

    Private Function DecodeText(ByVal type As Byte, ByVal raw As Byte()) As Object
        If raw Is Nothing Then Return Nothing
        If type = &HE7 OrElse type = &HEF Then Return Encoding.Unicode.GetString(raw)
        Return Encoding.GetEncoding(1252).GetString(raw)
    End Function

    Private Function ReadDays(ByVal r As ByteReader) As Date
        Dim b As Byte() = r.Bytes(3)
        Dim days As Integer = b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)
        Return New Date(1, 1, 1).AddDays(days)
    End Function

    Private Function ReadDateTime(ByVal r As ByteReader, ByVal length As Integer) As Date
        If length = 4 Then
            Dim days As Integer = r.U16()
            Dim minutes As Integer = r.U16()
            Return New Date(1900, 1, 1).AddDays(days).AddMinutes(minutes)
        End If
        Dim d As Integer = r.I32()
        Dim ticks As UInteger = r.U32()
        Return New Date(1900, 1, 1).AddDays(d).AddMilliseconds(Math.Round(ticks * 10.0 / 3.0))
    End Function

    Private Function ReadMoney(ByVal r As ByteReader, ByVal length As Integer) As Decimal
        If length = 4 Then Return CDec(r.I32()) / 10000D
        Dim high As Long = r.I32()
        Dim low As Long = r.U32()
        Return CDec((high << 32) Or low) / 10000D
    End Function
End Module
