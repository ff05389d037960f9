' Part of SqlServerStub, the stand-in for SQL Server written for this project's tests (see Program.vb).
' Reading request bytes and writing the TDS tokens of a response.
Imports System.IO
Imports System.Text

''' <summary>Reads little-endian values from a request message.</summary>
Friend Class ByteReader
    Public ReadOnly Data As Byte()
    Public Pos As Integer

    Public Sub New(ByVal data As Byte(), Optional ByVal start As Integer = 0)
        Me.Data = data
        Me.Pos = start
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property

    Private Sub Need(ByVal n As Integer)
        If n < 0 OrElse Pos + n > Data.Length Then Throw New InvalidDataException("request ends early")
    End Sub

    Public Function U8() As Byte
        Need(1)
        Pos += 1
        Return Data(Pos - 1)
    End Function

    Public Function U16() As Integer
        Need(2)
        Dim v As Integer = Data(Pos) Or (CInt(Data(Pos + 1)) << 8)
        Pos += 2
        Return v
    End Function

    Public Function I32() As Integer
        Need(4)
        Dim v As Integer = BitConverter.ToInt32(Data, Pos)
        Pos += 4
        Return v
    End Function

    Public Function U32() As UInteger
        Need(4)
        Dim v As UInteger = BitConverter.ToUInt32(Data, Pos)
        Pos += 4
        Return v
    End Function

    Public Function I64() As Long
        Need(8)
        Dim v As Long = BitConverter.ToInt64(Data, Pos)
        Pos += 8
        Return v
    End Function

    Public Function U64() As ULong
        Need(8)
        Dim v As ULong = BitConverter.ToUInt64(Data, Pos)
        Pos += 8
        Return v
    End Function

    Public Function Bytes(ByVal n As Integer) As Byte()
        Need(n)
        Dim b(n - 1) As Byte
        Buffer.BlockCopy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Public Sub Skip(ByVal n As Integer)
        Need(n)
        Pos += n
    End Sub

    ''' <summary>n UCS-2 characters.</summary>
    Public Function Chars(ByVal n As Integer) As String
        Need(n * 2)
        Dim s As String = Encoding.Unicode.GetString(Data, Pos, n * 2)
        Pos += n * 2
        Return s
    End Function

    ''' <summary>B_VARCHAR: a length byte in characters, then UCS-2.</summary>
    Public Function BVarChar() As String
        Return Chars(U8())
    End Function

    ''' <summary>A partially length-prefixed value: total length, then chunks, ended by a 0 chunk.
    ''' Nothing stands for NULL.</summary>
    Public Function Plp() As Byte()
        Dim total As ULong = U64()
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim chunk As Integer = CInt(U32())
            If chunk = 0 Then Exit Do
            ms.Write(Bytes(chunk), 0, chunk)
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>The client-side type a result column is sent as.</summary>
Friend Enum ColKind
    Int4
    Int8
    Float
    Bit
    DateTime
    Text
    TextMax
    Blob
    BlobMax
End Enum

Friend Class ResultColumn
    Public Name As String
    Public Kind As ColKind
    Public Sub New(ByVal name As String, ByVal kind As ColKind)
        Me.Name = name
        Me.Kind = kind
    End Sub
End Class

''' <summary>Collects the tokens of one response message.</summary>
Friend Class TokenWriter
    ' SQL_Latin1_General_CP1_CI_AS: LCID 0x0409, case-insensitive, sort id 52.
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Const ServerName As String = "SqlServerStub"

    Public Const DoneMore As Integer = &H1
    Public Const DoneError As Integer = &H2
    Public Const DoneCount As Integer = &H10
    Public Const DoneAttn As Integer = &H20
    Public Const TokDone As Byte = &HFD
    Public Const TokDoneProc As Byte = &HFE
    Public Const TokDoneInProc As Byte = &HFF

    Private ReadOnly Buf As New MemoryStream()
    Private ReadOnly W As New BinaryWriter(Buf)

    Public Function ToArray() As Byte()
        W.Flush()
        Return Buf.ToArray()
    End Function

    Public Sub Raw(ByVal b As Byte())
        W.Write(b)
    End Sub

    Private Sub BVarChar(ByVal s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        W.Write(CByte(s.Length))
        W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub USVarChar(ByVal s As String)
        If s Is Nothing Then s = ""
        If s.Length > 32000 Then s = s.Substring(0, 32000)
        W.Write(CUShort(s.Length))
        W.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>ENVCHANGE with text values (database, language, packet size).</summary>
    Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
        If newValue.Length > 255 Then newValue = newValue.Substring(0, 255)
        If oldValue.Length > 255 Then oldValue = oldValue.Substring(0, 255)
        W.Write(CByte(&HE3))
        W.Write(CUShort(1 + 1 + newValue.Length * 2 + 1 + oldValue.Length * 2))
        W.Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    ''' <summary>ENVCHANGE with binary values (collation, transactions, reset acknowledgement).</summary>
    Public Sub EnvChangeBinary(ByVal type As Byte, ByVal newValue As Byte(), ByVal oldValue As Byte())
        W.Write(CByte(&HE3))
        W.Write(CUShort(1 + 1 + newValue.Length + 1 + oldValue.Length))
        W.Write(type)
        W.Write(CByte(newValue.Length))
        W.Write(newValue)
        W.Write(CByte(oldValue.Length))
        W.Write(oldValue)
    End Sub

    ''' <summary>ERROR (class 11 and up make SqlClient throw SqlException) or INFO.</summary>
    Public Sub Message(ByVal isError As Boolean, ByVal number As Integer, ByVal state As Byte, ByVal severity As Byte, ByVal text As String)
        If text Is Nothing Then text = ""
        If text.Length > 32000 Then text = text.Substring(0, 32000)
        W.Write(If(isError, CByte(&HAA), CByte(&HAB)))
        W.Write(CUShort(4 + 1 + 1 + 2 + text.Length * 2 + 1 + ServerName.Length * 2 + 1 + 4))
        W.Write(number)
        W.Write(state)
        W.Write(severity)
        USVarChar(text)
        BVarChar(ServerName)
        ' The procedure name is always empty and the line number always 1, whereas SQL Server
        ' sends the procedure and line where the message arose.
        BVarChar("")
        W.Write(1) ' line number
    End Sub

    Public Sub LoginAck()
        Const prog As String = "Microsoft SQL Server"
        W.Write(CByte(&HAD))
        W.Write(CUShort(1 + 4 + 1 + prog.Length * 2 + 4))
        W.Write(CByte(1)) ' SQL_TSQL
        ' TDS 7.4 is acknowledged whatever version the client's LOGIN7 asked for, whereas SQL
        ' Server answers with a version the client requested.
        W.Write(New Byte() {&H74, &H0, &H0, &H4}) ' TDS 7.4
        BVarChar(prog)
        W.Write(New Byte() {12, 0, &H7, &HD0}) ' 12.0.2000
    End Sub

    Public Sub Done(ByVal token As Byte, ByVal status As Integer, ByVal curCmd As Integer, ByVal count As Long)
        W.Write(token)
        W.Write(CUShort(status))
        W.Write(CUShort(curCmd))
        W.Write(count)
    End Sub

    Public Sub ReturnStatus(ByVal value As Integer)
        W.Write(CByte(&H79))
        W.Write(value)
    End Sub

    ''' <summary>COLMETADATA, then one ROW token for each row.</summary>
    Public Sub ResultSet(ByVal cols As List(Of ResultColumn), ByVal rows As List(Of Object()))
        W.Write(CByte(&H81))
        W.Write(CUShort(cols.Count))
        For Each c As ResultColumn In cols
            W.Write(0UI)          ' user type
            ' Every column is declared nullable, whatever its source, whereas SQL Server reports
            ' each column's actual nullability.
            W.Write(CUShort(&H9)) ' nullable, updatability unknown
            Select Case c.Kind
                Case ColKind.Int4
                    W.Write(CByte(&H26)) : W.Write(CByte(4))
                Case ColKind.Int8
                    W.Write(CByte(&H26)) : W.Write(CByte(8))
                Case ColKind.Float
                    W.Write(CByte(&H6D)) : W.Write(CByte(8))
                Case ColKind.Bit
                    W.Write(CByte(&H68)) : W.Write(CByte(1))
                Case ColKind.DateTime
                    W.Write(CByte(&H6F)) : W.Write(CByte(8))
                Case ColKind.Text
                    W.Write(CByte(&HE7)) : W.Write(CUShort(8000)) : W.Write(Collation)
                Case ColKind.TextMax
                    W.Write(CByte(&HE7)) : W.Write(CUShort(&HFFFF)) : W.Write(Collation)
                Case ColKind.Blob
                    W.Write(CByte(&HA5)) : W.Write(CUShort(8000))
                Case ColKind.BlobMax
                    W.Write(CByte(&HA5)) : W.Write(CUShort(&HFFFF))
            End Select
            BVarChar(c.Name)
        Next
        For Each row As Object() In rows
            W.Write(CByte(&HD1))
            For i As Integer = 0 To cols.Count - 1
                WriteValue(cols(i).Kind, row(i))
            Next
        Next
    End Sub

    Private Sub WriteValue(ByVal kind As ColKind, ByVal v As Object)
        Dim isNull As Boolean = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case kind
            Case ColKind.Int4
                If isNull Then W.Write(CByte(0)) Else W.Write(CByte(4)) : W.Write(Convert.ToInt32(v))
            Case ColKind.Int8
                If isNull Then W.Write(CByte(0)) Else W.Write(CByte(8)) : W.Write(Convert.ToInt64(v))
            Case ColKind.Float
                If isNull Then W.Write(CByte(0)) Else W.Write(CByte(8)) : W.Write(Convert.ToDouble(v, Globalization.CultureInfo.InvariantCulture))
            Case ColKind.Bit
                If isNull Then W.Write(CByte(0)) Else W.Write(CByte(1)) : W.Write(If(Convert.ToBoolean(v), CByte(1), CByte(0)))
            Case ColKind.DateTime
                If isNull Then
                    W.Write(CByte(0))
                Else
                    Dim d As Date = CDate(v)
                    Dim ticks As Long = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                    ' A time past the last 1/300-second tick of the day is held at that tick,
                    ' whereas SQL Server rounds a datetime of 23:59:59.999 up to midnight of the
                    ' next day.
                    If ticks > 25919999 Then ticks = 25919999
                    W.Write(CByte(8))
                    W.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                    W.Write(CUInt(ticks))
                End If
            Case ColKind.Text
                If isNull Then
                    W.Write(CUShort(&HFFFF))
                Else
                    Dim b As Byte() = Encoding.Unicode.GetBytes(CStr(v))
                    W.Write(CUShort(b.Length))
                    W.Write(b)
                End If
            Case ColKind.TextMax
                WritePlp(If(isNull, Nothing, Encoding.Unicode.GetBytes(CStr(v))))
            Case ColKind.Blob
                If isNull Then
                    W.Write(CUShort(&HFFFF))
                Else
                    Dim b As Byte() = DirectCast(v, Byte())
                    W.Write(CUShort(b.Length))
                    W.Write(b)
                End If
            Case ColKind.BlobMax
                WritePlp(If(isNull, Nothing, DirectCast(v, Byte())))
        End Select
    End Sub

    Private Sub WritePlp(ByVal b As Byte())
        If b Is Nothing Then
            W.Write(&HFFFFFFFFFFFFFFFFUL)
            Return
        End If
        W.Write(CULng(b.Length))
        If b.Length > 0 Then
            W.Write(CUInt(b.Length))
            W.Write(b)
        End If
        W.Write(0UI)
    End Sub
End Class
