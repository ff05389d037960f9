' Part of SqlServerStub, the stand-in for SQL Server written for this project's tests (see Program.vb).
' Runs the statements of one connection on SQLite. Only what the suite's statements need is
' translated; everything else goes to SQLite as it is, and SQLite's error comes back to the client.
Imports System.Data.Common
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>SQL text with its string literals and quoted names taken out, so that the rewrites
''' below never touch them. A literal stands as \x01n\x01, a [name] or "name" as \x02n\x02.</summary>
Friend Class MaskedSql
    Public Code As String
    Public ReadOnly Texts As New List(Of String)
    Public ReadOnly Names As New List(Of String)

    Public Shared Function Parse(ByVal sql As String) As MaskedSql
        Dim m As New MaskedSql()
        Dim sb As New StringBuilder()
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim nextChar As Char = If(i + 1 < sql.Length, sql(i + 1), ChrW(0))
            If c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso nextChar = "'"c AndAlso (i = 0 OrElse Not IsWordChar(sql(i - 1)))) Then
                If c <> "'"c Then i += 1 ' N'...' is a plain literal for SQLite
                Dim value As String = Nothing
                i = ReadQuoted(sql, i, "'"c, value)
                sb.Append(ChrW(1)).Append(m.Texts.Count).Append(ChrW(1))
                m.Texts.Add(value)
            ElseIf c = "["c OrElse c = """"c Then
                Dim value As String = Nothing
                i = ReadQuoted(sql, i, If(c = "["c, "]"c, """"c), value)
                sb.Append(ChrW(2)).Append(m.Names.Count).Append(ChrW(2))
                m.Names.Add(value)
            ElseIf c = "-"c AndAlso nextChar = "-"c Then
                While i < sql.Length AndAlso sql(i) <> vbLf
                    i += 1
                End While
                sb.Append(" "c)
            ElseIf c = "/"c AndAlso nextChar = "*"c Then
                Dim close As Integer = sql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                i = If(close < 0, sql.Length, close + 2)
                sb.Append(" "c)
            Else
                sb.Append(c)
                i += 1
            End If
        End While
        m.Code = sb.ToString()
        Return m
    End Function

    Private Shared Function IsWordChar(ByVal c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c
    End Function

    ''' <summary>Reads from the opening quote at start; a doubled closing quote stands for one.</summary>
    Private Shared Function ReadQuoted(ByVal sql As String, ByVal start As Integer, ByVal closing As Char, ByRef value As String) As Integer
        Dim sb As New StringBuilder()
        Dim i As Integer = start + 1
        While i < sql.Length
            If sql(i) = closing Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = closing Then
                    sb.Append(closing)
                    i += 2
                    Continue While
                End If
                i += 1
                Exit While
            End If
            sb.Append(sql(i))
            i += 1
        End While
        value = sb.ToString()
        Return i
    End Function

    ''' <summary>SQL for SQLite: literals as '...', names as "...".</summary>
    Public Function Restore(ByVal code As String) As String
        Return Regex.Replace(code, "\x01(\d+)\x01|\x02(\d+)\x02",
            Function(x As Match) As String
                If x.Groups(1).Success Then Return "'" & Texts(Integer.Parse(x.Groups(1).Value)).Replace("'", "''") & "'"
                Return """" & Names(Integer.Parse(x.Groups(2).Value)).Replace("""", """""") & """"
            End Function)
    End Function

    ''' <summary>The plain name of a bare or quoted name token.</summary>
    Public Function PlainName(ByVal token As String) As String
        Dim x As Match = Regex.Match(token, "^\x02(\d+)\x02$")
        If x.Success Then Return Names(Integer.Parse(x.Groups(1).Value))
        Return token
    End Function

    ''' <summary>The text of a literal token (\x01n\x01).</summary>
    Public Function TextOf(ByVal token As String) As String
        Dim x As Match = Regex.Match(token, "^\x01(\d+)\x01$")
        If x.Success Then Return Texts(Integer.Parse(x.Groups(1).Value))
        Return Nothing
    End Function
End Class

Friend Class SqlRunner
    Implements IDisposable

    Private Const Id As String = "(\x02\d+\x02|[A-Za-z_#][\w$#@]*)"
    Private Const Lit As String = "(\x01\d+\x01|@\w+)"
    Private Const Opt As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline
    Private Shared ReadOnly ReUse As New Regex("^USE\s+" & Id & "$", Opt)
    ''' <summary>
    ''' None of these patterns end with $, so text after the matched part is passed over and
    ''' ignored: anything after the name in CREATE DATABASE, options after the password in CREATE
    ''' LOGIN (DEFAULT_DATABASE, CHECK_POLICY), and anything after the login in CREATE USER. SQL
    ''' Server applies those options. A login's default database is always master here.
    ''' </summary>
    Private Shared ReadOnly ReCreateDb As New Regex("^CREATE\s+DATABASE\s+" & Id, Opt)
    Private Shared ReadOnly ReCreateLogin As New Regex("^CREATE\s+LOGIN\s+" & Id & "\s+WITH\s+PASSWORD\s*=\s*" & Lit, Opt)
    Private Shared ReadOnly ReCreateUser As New Regex("^CREATE\s+USER\s+" & Id & "(?:\s+(?:FOR|FROM)\s+LOGIN\s+" & Id & ")?", Opt)
    Private Shared ReadOnly ReAddRole As New Regex("^EXEC(?:UTE)?\s+(?:" & Id & "\s*\.\s*)*sp_addrolemember\s+(?:@rolename\s*=\s*)?" & Lit & "\s*,\s*(?:@membername\s*=\s*)?" & Lit & "$", Opt)
    Private Shared ReadOnly ReBegin As New Regex("^BEGIN\s+TRAN(?:SACTION)?(?:\s+" & Id & ")?$", Opt)
    Private Shared ReadOnly ReCommit As New Regex("^COMMIT(?:\s+(?:TRAN|TRANSACTION|WORK))?(?:\s+" & Id & ")?$", Opt)
    Private Shared ReadOnly ReRollback As New Regex("^ROLLBACK(?:\s+(?:TRAN|TRANSACTION|WORK))?(?:\s+" & Id & ")?$", Opt)
    Private Shared ReadOnly ReSetOption As New Regex("^SET\s+[A-Za-z_]", Opt)
    Private Const Hint As String = "(?:NOLOCK|UPDLOCK|ROWLOCK|HOLDLOCK|PAGLOCK|TABLOCK|TABLOCKX|XLOCK|READPAST|NOWAIT|READCOMMITTED|READUNCOMMITTED|REPEATABLEREAD|SERIALIZABLE)"
    Private Shared ReadOnly ReHints As New Regex("\bWITH\s*\(\s*" & Hint & "(?:[\s,]+" & Hint & ")*\s*\)", Opt)
    Private Shared ReadOnly ReMax As New Regex("\b(N?VARCHAR|VARBINARY|N?CHAR|BINARY)\s*\(\s*MAX\s*\)", Opt)
    Private Shared ReadOnly ReTop As New Regex("^SELECT\s+(?<d>DISTINCT\s+)?TOP\s*(?:\(\s*(?<n>\d+|@\w+)\s*\)|(?<n>\d+))\s*", Opt)
    Private Shared ReadOnly ReParam As New Regex("(?<![@\w])@(\w+)", Opt)

    Private Shared NextTransaction As Long = 0

    Public CurrentDb As String
    Private ReadOnly LoginDb As String
    Private Conn As DbConnection
    Private TranCount As Integer = 0
    Private TranId As Long = 0

    Public Sub New(ByVal database As String)
        LoginDb = database
        Open(database)
    End Sub

    Private Sub Open(ByVal database As String)
        Dim file As String = Catalog.FileOf(database)
        If Conn IsNot Nothing Then Conn.Dispose()
        Conn = Sqlite.Open(file)
        CurrentDb = database
        ' sys.* and INFORMATION_SCHEMA.* are tables in private in-memory databases, filled just before
        ' a statement that names them.
        Exec(Conn, "ATTACH DATABASE ':memory:' AS sys")
        Exec(Conn, "ATTACH DATABASE ':memory:' AS INFORMATION_SCHEMA")
        Exec(Conn, "CREATE TABLE sys.databases (name TEXT COLLATE NOCASE, database_id INTEGER, create_date TEXT, state_desc TEXT)")
        Exec(Conn, "CREATE TABLE sys.syslogins (name TEXT COLLATE NOCASE, loginname TEXT COLLATE NOCASE, createdate TEXT, dbname TEXT, hasaccess INTEGER)")
        Exec(Conn, "CREATE TABLE sys.database_principals (name TEXT COLLATE NOCASE, principal_id INTEGER, type TEXT, type_desc TEXT, default_schema_name TEXT)")
        Exec(Conn, "CREATE TABLE INFORMATION_SCHEMA.TABLES (TABLE_CATALOG TEXT, TABLE_SCHEMA TEXT, TABLE_NAME TEXT COLLATE NOCASE, TABLE_TYPE TEXT)")
        ' Only these nine columns exist. SQL Server's view also has columns such as
        ' NUMERIC_PRECISION, DATETIME_PRECISION and COLLATION_NAME, so a query naming them fails
        ' here with "no such column".
        Exec(Conn, "CREATE TABLE INFORMATION_SCHEMA.COLUMNS (TABLE_CATALOG TEXT, TABLE_SCHEMA TEXT, TABLE_NAME TEXT COLLATE NOCASE, COLUMN_NAME TEXT COLLATE NOCASE, ORDINAL_POSITION INTEGER, COLUMN_DEFAULT TEXT, IS_NULLABLE TEXT, DATA_TYPE TEXT, CHARACTER_MAXIMUM_LENGTH INTEGER)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Conn IsNot Nothing Then Conn.Dispose()
        Conn = Nothing
    End Sub

    ''' <summary>A connection taken again from the client's pool: back to the login's database,
    ''' open transaction rolled back unless kept.</summary>
    Public Sub Reset(ByVal keepTransaction As Boolean)
        If Not keepTransaction AndAlso TranCount > 0 Then
            Try
                Exec(Conn, "ROLLBACK")
            Catch ex As DbException
            End Try
            TranCount = 0
        End If
        If TranCount = 0 AndAlso Not String.Equals(CurrentDb, LoginDb, StringComparison.OrdinalIgnoreCase) Then Open(LoginDb)
    End Sub

    ''' <summary>Runs the statements of a batch (or of sp_executesql when inProc) and writes their
    ''' results. Stops at the first failing statement.</summary>
    ''' <returns>False when a statement failed.</returns>
    Public Function RunBatch(ByVal sql As String, ByVal params As Dictionary(Of String, Object), ByVal w As TokenWriter, ByVal inProc As Boolean) As Boolean
        Dim m As MaskedSql = MaskedSql.Parse(sql)
        Dim parts As New List(Of String)
        ' Statements are split only at semicolons. SQL Server needs none between statements, so
        ' SELECT 1 SELECT 2 runs there as two statements but reaches SQLite here as one text.
        For Each part As String In m.Code.Split(";"c)
            If part.Trim() <> "" Then parts.Add(part.Trim())
        Next
        Dim token As Byte = If(inProc, TokenWriter.TokDoneInProc, TokenWriter.TokDone)
        If parts.Count = 0 Then
            If Not inProc Then w.Done(TokenWriter.TokDone, 0, 0, 0)
            Return True
        End If
        For i As Integer = 0 To parts.Count - 1
            Dim more As Integer = If(i < parts.Count - 1 OrElse inProc, TokenWriter.DoneMore, 0)
            Dim failure As String = Nothing
            Dim number As Integer = 50000
            ' Each statement's tokens are kept apart, so a failure halfway leaves no broken token.
            Dim part As New TokenWriter()
            Try
                RunStatement(m, parts(i), params, part, token, more)
                w.Raw(part.ToArray())
            Catch ex As StubError
                failure = ex.Message
                number = ex.Number
            Catch ex As DbException
                failure = SqliteMessage(ex)
                number = ErrorNumber(failure)
            Catch ex As Exception
                failure = ex.GetType().Name & ": " & ex.Message
            End Try
            ' Any error ends the rest of the batch here. In SQL Server, many errors, such as 2627,
            ' end only their own statement, and the batch goes on.
            If failure IsNot Nothing Then
                If Trace Then Log("error " & number & ": " & failure)
                w.Message(True, number, 1, 16, failure)
                w.Done(token, TokenWriter.DoneError Or If(inProc, TokenWriter.DoneMore, 0), 0, 0)
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>SQLite's own message, without the provider's first line.</summary>
    Private Shared Function SqliteMessage(ByVal ex As Exception) As String
        Dim text As String = ex.Message.Replace(vbCr, "")
        If text.StartsWith("SQLite error" & vbLf) Then text = text.Substring(13)
        Return text.Trim()
    End Function

    Private Shared Function ErrorNumber(ByVal text As String) As Integer
        If text.Contains("no such table") Then Return 208
        If text.Contains("no such column") Then Return 207
        If text.Contains("already exists") Then Return 2714
        If text.Contains("syntax error") Then Return 102
        If text.Contains("UNIQUE constraint") Then Return 2627
        ' Any other SQLite error is sent with number 50000 and SQLite's own text. SQL Server would
        ' give its own number and message.
        Return 50000
    End Function

    Private Shared Function ArgValue(ByVal m As MaskedSql, ByVal token As String, ByVal params As Dictionary(Of String, Object)) As String
        If token.StartsWith("@") Then
            Dim v As Object = Nothing
            If params.TryGetValue(token.Substring(1).ToLowerInvariant(), v) AndAlso v IsNot Nothing Then Return v.ToString()
            Throw New StubError(137, "Must declare the scalar variable """ & token & """.")
        End If
        Return m.TextOf(token)
    End Function

    Private Sub RunStatement(ByVal m As MaskedSql, ByVal code As String, ByVal params As Dictionary(Of String, Object), ByVal w As TokenWriter, ByVal token As Byte, ByVal more As Integer)
        Dim x As Match = ReUse.Match(code)
        If x.Success Then
            UseDatabase(m.PlainName(x.Groups(1).Value), w)
            w.Done(token, more, 0, 0)
            Return
        End If
        x = ReCreateDb.Match(code)
        If x.Success Then
            Catalog.CreateDatabase(m.PlainName(x.Groups(1).Value))
            w.Done(token, more, 0, 0)
            Return
        End If
        x = ReCreateLogin.Match(code)
        If x.Success Then
            Catalog.CreateLogin(m.PlainName(x.Groups(1).Value), ArgValue(m, x.Groups(2).Value, params))
            w.Done(token, more, 0, 0)
            Return
        End If
        x = ReCreateUser.Match(code)
        If x.Success Then
            Dim user As String = m.PlainName(x.Groups(1).Value)
            Catalog.CreateUser(CurrentDb, user, If(x.Groups(2).Success, m.PlainName(x.Groups(2).Value), user))
            w.Done(token, more, 0, 0)
            Return
        End If
        x = ReAddRole.Match(code)
        If x.Success Then
            Catalog.AddRoleMember(CurrentDb, ArgValue(m, x.Groups(2).Value, params), ArgValue(m, x.Groups(3).Value, params))
            w.Done(token, more, 0, 0)
            Return
        End If
        If ReBegin.IsMatch(code) Then
            BeginTransaction(w)
            w.Done(token, more, 0, 0)
            Return
        End If
        If ReCommit.IsMatch(code) Then
            CommitTransaction(w)
            w.Done(token, more, 0, 0)
            Return
        End If
        If ReRollback.IsMatch(code) Then
            RollbackTransaction(w)
            w.Done(token, more, 0, 0)
            Return
        End If
        If ReSetOption.IsMatch(code) Then ' session options (SET NOCOUNT, SET ANSI_...) are not kept
            w.Done(token, more, 0, 0)
            Return
        End If

        ' Another connection may have changed the schema (ALTER TABLE). SQLite notices that only when
        ' a statement runs, and Mono.Data.Sqlite would then still give the old column list once, so
        ' a small read comes first.
        Exec(Conn, "SELECT 1 FROM main.sqlite_master LIMIT 1")
        Dim sql As String = m.Restore(Translate(m, code))
        If Regex.IsMatch(sql, "\bsys\b", RegexOptions.IgnoreCase) Then RefreshSys()
        If sql.IndexOf("information_schema", StringComparison.OrdinalIgnoreCase) >= 0 Then RefreshInformationSchema()
        If Trace Then Log("sqlite: " & sql)

        Using cmd As DbCommand = Conn.CreateCommand()
            cmd.CommandText = sql
            For Each kv As KeyValuePair(Of String, Object) In params
                If Regex.IsMatch(code, "@" & Regex.Escape(kv.Key) & "(?!\w)", RegexOptions.IgnoreCase) Then
                    Dim p As DbParameter = cmd.CreateParameter()
                    p.ParameterName = "@" & kv.Key
                    p.Value = ToSqlite(kv.Value)
                    cmd.Parameters.Add(p)
                End If
            Next
            Using reader As DbDataReader = cmd.ExecuteReader()
                If reader.FieldCount > 0 Then
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        For i As Integer = 0 To row.Length - 1
                            row(i) = ReadValue(reader, i)
                        Next
                        rows.Add(row)
                    End While
                    w.ResultSet(Columns(reader, rows), rows)
                    w.Done(token, more Or TokenWriter.DoneCount, &HC1, rows.Count)
                Else
                    Dim verb As String = Regex.Match(code, "^\w+").Value.ToUpperInvariant()
                    Dim curCmd As Integer = 0
                    Select Case verb
                        Case "INSERT", "REPLACE" : curCmd = &HC3
                        Case "DELETE" : curCmd = &HC4
                        Case "UPDATE" : curCmd = &HC5
                    End Select
                    If curCmd <> 0 Then
                        w.Done(token, more Or TokenWriter.DoneCount, curCmd, Math.Max(0, reader.RecordsAffected))
                    Else
                        w.Done(token, more, 0, 0)
                    End If
                End If
            End Using
        End Using
    End Sub

    ''' <summary>The rewrites the suite's statements need: table hints, (MAX), dbo., TOP, and
    ''' parameter names in lower case (SQL Server compares them without case).</summary>
    Private Shared Function Translate(ByVal m As MaskedSql, ByVal code As String) As String
        Dim s As String = ReHints.Replace(code, " ")
        s = ReMax.Replace(s, "$1(-1)")
        s = Regex.Replace(s, "(?:\bdbo|\x02(\d+)\x02)\s*\.\s*(?=[\x02\w])",
            Function(x As Match) As String
                If x.Groups(1).Success AndAlso Not String.Equals(m.Names(Integer.Parse(x.Groups(1).Value)), "dbo", StringComparison.OrdinalIgnoreCase) Then Return x.Value
                Return ""
            End Function, RegexOptions.IgnoreCase)
        Dim top As Match = ReTop.Match(s)
        If top.Success Then
            s = "SELECT " & top.Groups("d").Value & s.Substring(top.Length) & " LIMIT " & top.Groups("n").Value
        End If
        Return ReParam.Replace(s, Function(x As Match) "@" & x.Groups(1).Value.ToLowerInvariant())
    End Function

    Private Sub UseDatabase(ByVal name As String, ByVal w As TokenWriter)
        Dim found As String = Catalog.FindDatabase(name)
        If found Is Nothing Then Throw New StubError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        ' SQL Server allows USE inside a transaction. This code refuses it because the transaction
        ' lives on the SQLite connection of one file, and Open would dispose that connection.
        If TranCount > 0 AndAlso Not String.Equals(found, CurrentDb, StringComparison.OrdinalIgnoreCase) Then
            Throw New StubError(3902, "The stand-in cannot change the database inside a transaction.")
        End If
        Dim old As String = CurrentDb
        If Not String.Equals(found, CurrentDb, StringComparison.OrdinalIgnoreCase) Then Open(found)
        CurrentDb = found
        w.EnvChange(1, found, old)
        w.Message(False, 5701, 1, 0, "Changed database context to '" & found & "'.")
    End Sub

    Public Sub BeginTransaction(ByVal w As TokenWriter)
        If TranCount = 0 Then
            ' BEGIN IMMEDIATE takes SQLite's write lock on the whole file at once. Until COMMIT or
            ' ROLLBACK, other connections' writes to the same database wait up to the 10-second
            ' busy_timeout set in Sqlite.Open and then fail. SQL Server locks rows or pages
            ' instead.
            Exec(Conn, "BEGIN IMMEDIATE")
            TranId = Interlocked.Increment(NextTransaction)
            w.EnvChangeBinary(8, BitConverter.GetBytes(TranId), New Byte() {})
        End If
        TranCount += 1
    End Sub

    Public Sub CommitTransaction(ByVal w As TokenWriter)
        If TranCount = 0 Then Throw New StubError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        If TranCount = 1 Then
            Exec(Conn, "COMMIT")
            w.EnvChangeBinary(9, New Byte() {}, BitConverter.GetBytes(TranId))
        End If
        TranCount -= 1
    End Sub

    Public Sub RollbackTransaction(ByVal w As TokenWriter)
        If TranCount = 0 Then Throw New StubError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.")
        Exec(Conn, "ROLLBACK")
        TranCount = 0
        w.EnvChangeBinary(10, New Byte() {}, BitConverter.GetBytes(TranId))
    End Sub

    Private Sub RefreshSys()
        Exec(Conn, "DELETE FROM sys.databases")
        For Each r As Object() In Catalog.Databases()
            Exec(Conn, "INSERT INTO sys.databases VALUES (@p0, @p1, @p2, 'ONLINE')", r(0), r(1), r(2))
        Next
        Exec(Conn, "DELETE FROM sys.syslogins")
        For Each r As Object() In Catalog.Logins()
            Exec(Conn, "INSERT INTO sys.syslogins VALUES (@p0, @p0, @p1, @p2, 1)", r(0), r(1), r(2))
        Next
        Exec(Conn, "DELETE FROM sys.database_principals")
        For Each r As Object() In Catalog.Principals(CurrentDb)
            Exec(Conn, "INSERT INTO sys.database_principals VALUES (@p0, @p1, @p2, @p3, CASE WHEN @p2 = 'S' THEN 'dbo' END)", r(0), r(1), r(2), r(3))
        Next
    End Sub

    Private Sub RefreshInformationSchema()
        Const userObjects As String = "m.type IN ('table', 'view') AND m.name NOT LIKE 'sqlite!_%' ESCAPE '!' AND m.name NOT LIKE 'sqlserverstub!_%' ESCAPE '!'"
        Exec(Conn, "DELETE FROM INFORMATION_SCHEMA.TABLES")
        Exec(Conn, "INSERT INTO INFORMATION_SCHEMA.TABLES SELECT @p0, 'dbo', m.name, CASE m.type WHEN 'view' THEN 'VIEW' ELSE 'BASE TABLE' END " &
                   "FROM main.sqlite_master m WHERE " & userObjects & " ORDER BY m.name", CurrentDb)
        Exec(Conn, "DELETE FROM INFORMATION_SCHEMA.COLUMNS")
        ' COLUMN_DEFAULT is SQLite's default text as it was written. SQL Server wraps it in
        ' parentheses, as in ((0)).
        Exec(Conn, "INSERT INTO INFORMATION_SCHEMA.COLUMNS SELECT @p0, 'dbo', m.name, p.name, p.cid + 1, p.dflt_value, " &
                   "CASE WHEN p.""notnull"" THEN 'NO' ELSE 'YES' END, " &
                   "lower(trim(CASE WHEN instr(p.type, '(') > 0 THEN substr(p.type, 1, instr(p.type, '(') - 1) ELSE p.type END)), " &
                   "CASE WHEN instr(p.type, '(') > 0 AND lower(p.type) LIKE '%char%' THEN CAST(substr(p.type, instr(p.type, '(') + 1) AS INTEGER) END " &
                   "FROM main.sqlite_master m, pragma_table_info(m.name, 'main') p WHERE " & userObjects & " ORDER BY m.name, p.cid", CurrentDb)
    End Sub

    ''' <summary>A parameter value as SQLite should store it.</summary>
    Private Shared Function ToSqlite(ByVal v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        If TypeOf v Is Boolean Then Return If(CBool(v), 1L, 0L)
        If TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer Then Return Convert.ToInt64(v)
        If TypeOf v Is Single Then Return Convert.ToDouble(v)
        If TypeOf v Is Decimal Then Return CDec(v).ToString(CultureInfo.InvariantCulture)
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Guid Then Return v.ToString().ToUpperInvariant()
        Return v
    End Function

    Private Shared Function ReadValue(ByVal reader As DbDataReader, ByVal i As Integer) As Object
        Try
            Return reader.GetValue(i)
        Catch ex As Exception
            ' a value that does not fit the column's declared type (text in a DATETIME column)
            Try
                Return reader.GetString(i)
            Catch ex2 As Exception
                Return DBNull.Value
            End Try
        End Try
    End Function

    Private Shared Function AsText(ByVal v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull OrElse TypeOf v Is String Then Return v
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf v Is Single Then Return CSng(v).ToString("R", CultureInfo.InvariantCulture)
        If TypeOf v Is Date Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf v Is Byte() Then Return "0x" & BitConverter.ToString(DirectCast(v, Byte())).Replace("-", "")
        If TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Return v.ToString()
    End Function

    ''' <summary>Chooses each column's type from the values SQLite returned; text values are
    ''' converted in place when a column mixes kinds.</summary>
    Private Shared Function Columns(ByVal reader As DbDataReader, ByVal rows As List(Of Object())) As List(Of ResultColumn)
        ' Because types come from the returned values, the same query can report int for one
        ' result and float or nvarchar for another. SQL Server reports the declared type of each
        ' column.
        Dim result As New List(Of ResultColumn)
        For i As Integer = 0 To reader.FieldCount - 1
            Dim declared As String = ""
            Try
                declared = If(reader.GetDataTypeName(i), "").ToUpperInvariant()
            Catch ex As Exception
            End Try
            ' (locals keep their value between loop rounds unless set here)
            Dim hasBit As Boolean = False, hasInt As Boolean = False, wide As Boolean = False, hasFloat As Boolean = False
            Dim hasDate As Boolean = False, hasBlob As Boolean = False, hasText As Boolean = False
            For Each row As Object() In rows
                Dim v As Object = row(i)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                If TypeOf v Is Boolean Then
                    hasBit = True
                ElseIf TypeOf v Is Byte OrElse TypeOf v Is Short OrElse TypeOf v Is Integer OrElse TypeOf v Is Long OrElse TypeOf v Is SByte OrElse TypeOf v Is UShort OrElse TypeOf v Is UInteger Then
                    hasInt = True
                    Dim n As Long = Convert.ToInt64(v)
                    If n > Integer.MaxValue OrElse n < Integer.MinValue Then wide = True
                ElseIf TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Decimal Then
                    hasFloat = True
                ElseIf TypeOf v Is Date Then
                    hasDate = True
                ElseIf TypeOf v Is Byte() Then
                    hasBlob = True
                Else
                    hasText = True
                End If
            Next
            Dim numbers As Boolean = hasBit OrElse hasInt OrElse hasFloat
            Dim kind As ColKind
            If hasText OrElse (hasDate AndAlso (numbers OrElse hasBlob)) OrElse (hasBlob AndAlso numbers) Then
                kind = ColKind.Text
            ElseIf hasBlob Then
                kind = ColKind.Blob
            ElseIf hasDate Then
                kind = ColKind.DateTime
            ElseIf hasFloat Then
                kind = ColKind.Float
            ElseIf hasInt Then
                kind = If(wide OrElse declared.Contains("BIGINT"), ColKind.Int8, ColKind.Int4)
            ElseIf hasBit Then
                kind = ColKind.Bit
            Else
                kind = KindOfEmpty(reader, i, declared)
            End If
            If kind = ColKind.Text Then
                For Each row As Object() In rows
                    row(i) = AsText(row(i))
                    If TypeOf row(i) Is String AndAlso CStr(row(i)).Length > 4000 Then kind = ColKind.TextMax
                Next
            ElseIf kind = ColKind.Blob Then
                For Each row As Object() In rows
                    If TypeOf row(i) Is Byte() AndAlso DirectCast(row(i), Byte()).Length > 8000 Then kind = ColKind.BlobMax
                Next
            End If
            Dim name As String = reader.GetName(i)
            result.Add(New ResultColumn(If(name, ""), kind))
        Next
        Return result
    End Function

    ''' <summary>A column with no values: its type from the declaration.</summary>
    Private Shared Function KindOfEmpty(ByVal reader As DbDataReader, ByVal i As Integer, ByVal declared As String) As ColKind
        ' There is no DATE, TIME or DECIMAL case. An empty DATETIME, DECIMAL or NUMERIC column is
        ' therefore reported as text, where SQL Server reports its declared type.
        If declared.Contains("CHAR") OrElse declared.Contains("TEXT") OrElse declared.Contains("CLOB") Then Return ColKind.Text
        If declared.Contains("BIGINT") Then Return ColKind.Int8
        If declared.Contains("INT") Then Return ColKind.Int4
        If declared.Contains("REAL") OrElse declared.Contains("FLOA") OrElse declared.Contains("DOUB") Then Return ColKind.Float
        If declared.Contains("BIT") OrElse declared.Contains("BOOL") Then Return ColKind.Bit
        If declared.Contains("BLOB") OrElse declared.Contains("BINARY") Then Return ColKind.Blob
        Return ColKind.Text
    End Function
End Class
