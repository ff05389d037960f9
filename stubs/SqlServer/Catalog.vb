' Part of SqlServerStub, the stand-in for SQL Server written for this project's tests (see Program.vb).
' Opening SQLite files through Mono.Data.Sqlite (loaded at run time), and the server catalog in
' master.sqlite: databases, logins, database users and role members.
Imports System.Data.Common
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>An error sent to the client as an ERROR token with SQL Server's number.</summary>
Friend Class StubError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(ByVal number As Integer, ByVal text As String)
        MyBase.New(text)
        Me.Number = number
    End Sub
End Class

Friend Module Sqlite
    Private Const ConnectionTypeName As String = "Mono.Data.Sqlite.SqliteConnection, Mono.Data.Sqlite, Version=4.0.0.0, Culture=neutral, PublicKeyToken=0738eb9f132ed756"
    Private ConnectionType As Type

    Public Function Open(ByVal file As String) As DbConnection
        If ConnectionType Is Nothing Then ConnectionType = Type.GetType(ConnectionTypeName, True)
        Dim builder As New DbConnectionStringBuilder()
        builder("Data Source") = file
        builder("Version") = "3"
        ' Mono.Data.Sqlite sets journal_mode=DELETE on open, so the files keep SQLite's rollback journal.
        Dim c As DbConnection = DirectCast(Activator.CreateInstance(ConnectionType), DbConnection)
        c.ConnectionString = builder.ConnectionString
        c.Open()
        Exec(c, "PRAGMA busy_timeout = 10000")
        Return c
    End Function

    Private Function Command(ByVal c As DbConnection, ByVal sql As String, ByVal args() As Object) As DbCommand
        Dim cmd As DbCommand = c.CreateCommand()
        cmd.CommandText = sql
        For i As Integer = 0 To args.Length - 1
            Dim p As DbParameter = cmd.CreateParameter()
            p.ParameterName = "@p" & i
            p.Value = If(args(i), DBNull.Value)
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    ''' <summary>Runs a statement with positional parameters @p0, @p1, ...</summary>
    Public Function Exec(ByVal c As DbConnection, ByVal sql As String, ByVal ParamArray args() As Object) As Integer
        Using cmd As DbCommand = Command(c, sql, args)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    Public Function Rows(ByVal c As DbConnection, ByVal sql As String, ByVal ParamArray args() As Object) As List(Of Object())
        Dim result As New List(Of Object())
        Using cmd As DbCommand = Command(c, sql, args)
            Using reader As DbDataReader = cmd.ExecuteReader()
                While reader.Read()
                    Dim row(reader.FieldCount - 1) As Object
                    reader.GetValues(row)
                    result.Add(row)
                End While
            End Using
        End Using
        Return result
    End Function
End Module

Friend Module Catalog
    Private Folder As String
    Private ReadOnly Gate As New Object

    Private ReadOnly Property MasterFile As String
        Get
            Return Path.Combine(Folder, "master.sqlite")
        End Get
    End Property

    Private Function Hash(ByVal password As String) As String
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(password))).Replace("-", "")
        End Using
    End Function

    ''' <summary>One query on the master file, under the catalog's lock.</summary>
    Private Function MasterRows(ByVal sql As String, ByVal ParamArray args() As Object) As List(Of Object())
        SyncLock Gate
            Using c As DbConnection = Sqlite.Open(MasterFile)
                Return Rows(c, sql, args)
            End Using
        End SyncLock
    End Function

    Private Function Stamp() As String
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function

    Public Sub Init(ByVal dataFolder As String, ByVal adminUser As String, ByVal adminPassword As String)
        Folder = dataFolder
        SyncLock Gate
            Using c As DbConnection = Sqlite.Open(MasterFile)
                Exec(c, "CREATE TABLE IF NOT EXISTS sqlserverstub_databases (name TEXT COLLATE NOCASE PRIMARY KEY, database_id INTEGER, file TEXT, create_date TEXT)")
                Exec(c, "CREATE TABLE IF NOT EXISTS sqlserverstub_logins (name TEXT COLLATE NOCASE PRIMARY KEY, password_hash TEXT, createdate TEXT, dbname TEXT)")
                Exec(c, "CREATE TABLE IF NOT EXISTS sqlserverstub_principals (database_name TEXT COLLATE NOCASE, name TEXT COLLATE NOCASE, principal_id INTEGER, type TEXT, type_desc TEXT, login_name TEXT, PRIMARY KEY (database_name, name))")
                Exec(c, "CREATE TABLE IF NOT EXISTS sqlserverstub_role_members (database_name TEXT COLLATE NOCASE, role TEXT COLLATE NOCASE, member TEXT COLLATE NOCASE, PRIMARY KEY (database_name, role, member))")
                ' Only master is entered in the catalog, so sys.databases lists master and the
                ' created databases but not tempdb, model or msdb as SQL Server does.
                ' CreateDatabase still starts numbering at 5, after the ids 1 to 4 that those four
                ' hold in SQL Server.
                Exec(c, "INSERT OR IGNORE INTO sqlserverstub_databases VALUES ('master', 1, 'master.sqlite', @p0)", Stamp())
                Exec(c, "INSERT OR REPLACE INTO sqlserverstub_logins VALUES (@p0, @p1, @p2, 'master')", adminUser, Hash(adminPassword), Stamp())
                AddStandardPrincipals(c, "master")
            End Using
        End SyncLock
    End Sub

    Private Sub AddStandardPrincipals(ByVal c As DbConnection, ByVal database As String)
        ' Only these four principals are made for each database. A SQL Server database also has
        ' sys, INFORMATION_SCHEMA and fixed roles such as db_datareader and db_datawriter.
        For Each p As Object() In New Object()() {
                New Object() {"public", 0, "R", "DATABASE_ROLE"},
                New Object() {"dbo", 1, "S", "SQL_USER"},
                New Object() {"guest", 2, "S", "SQL_USER"},
                New Object() {"db_owner", 16384, "R", "DATABASE_ROLE"}}
            Exec(c, "INSERT OR IGNORE INTO sqlserverstub_principals VALUES (@p0, @p1, @p2, @p3, @p4, NULL)", database, p(0), p(1), p(2), p(3))
        Next
    End Sub

    ''' <summary>The database's name as created, or Nothing when there is none of that name.</summary>
    Public Function FindDatabase(ByVal name As String) As String
        Dim found As List(Of Object()) = MasterRows("SELECT name FROM sqlserverstub_databases WHERE name = @p0", name)
        Return If(found.Count = 0, Nothing, CStr(found(0)(0)))
    End Function

    Public Function FileOf(ByVal name As String) As String
        Dim found As List(Of Object()) = MasterRows("SELECT file FROM sqlserverstub_databases WHERE name = @p0", name)
        If found.Count = 0 Then Throw New StubError(911, "Database '" & name & "' does not exist. Make sure that the name is entered correctly.")
        Return Path.Combine(Folder, CStr(found(0)(0)))
    End Function

    Public Sub CreateDatabase(ByVal name As String)
        If name.Trim() = "" Then Throw New StubError(102, "Incorrect syntax near 'DATABASE'.")
        SyncLock Gate
            Using c As DbConnection = Sqlite.Open(MasterFile)
                If Rows(c, "SELECT 1 FROM sqlserverstub_databases WHERE name = @p0", name).Count > 0 Then
                    Throw New StubError(1801, "Database '" & name & "' already exists. Choose a different database name.")
                End If
                Dim id As Long = CLng(Rows(c, "SELECT COALESCE(MAX(database_id), 4) + 1 FROM sqlserverstub_databases")(0)(0))
                Dim fileName As String = Regex.Replace(name, "[^A-Za-z0-9_\-]", "_") & ".sqlite"
                If File.Exists(Path.Combine(Folder, fileName)) OrElse
                   Rows(c, "SELECT 1 FROM sqlserverstub_databases WHERE file = @p0", fileName).Count > 0 Then
                    fileName = Regex.Replace(name, "[^A-Za-z0-9_\-]", "_") & "_" & id & ".sqlite"
                End If
                Using created As DbConnection = Sqlite.Open(Path.Combine(Folder, fileName))
                End Using
                Exec(c, "INSERT INTO sqlserverstub_databases VALUES (@p0, @p1, @p2, @p3)", name, id, fileName, Stamp())
                AddStandardPrincipals(c, name)
            End Using
        End SyncLock
    End Sub

    Public Function CheckLogin(ByVal name As String, ByVal password As String) As Boolean
        Return MasterRows("SELECT 1 FROM sqlserverstub_logins WHERE name = @p0 AND password_hash = @p1", name, Hash(password)).Count > 0
    End Function

    Public Sub CreateLogin(ByVal name As String, ByVal password As String)
        SyncLock Gate
            Using c As DbConnection = Sqlite.Open(MasterFile)
                If Rows(c, "SELECT 1 FROM sqlserverstub_logins WHERE name = @p0", name).Count > 0 Then
                    Throw New StubError(15025, "The server principal '" & name & "' already exists.")
                End If
                Exec(c, "INSERT INTO sqlserverstub_logins VALUES (@p0, @p1, @p2, 'master')", name, Hash(password), Stamp())
            End Using
        End SyncLock
    End Sub

    Public Sub CreateUser(ByVal database As String, ByVal name As String, ByVal login As String)
        SyncLock Gate
            Using c As DbConnection = Sqlite.Open(MasterFile)
                If Rows(c, "SELECT 1 FROM sqlserverstub_logins WHERE name = @p0", login).Count = 0 Then
                    Throw New StubError(15007, "'" & login & "' is not a valid login or you do not have permission.")
                End If
                If Rows(c, "SELECT 1 FROM sqlserverstub_principals WHERE database_name = @p0 AND name = @p1", database, name).Count > 0 Then
                    Throw New StubError(15023, "User, group, or role '" & name & "' already exists in the current database.")
                End If
                Dim id As Long = CLng(Rows(c, "SELECT COALESCE(MAX(principal_id), 4) + 1 FROM sqlserverstub_principals WHERE database_name = @p0 AND principal_id < 16384", database)(0)(0))
                Exec(c, "INSERT INTO sqlserverstub_principals VALUES (@p0, @p1, @p2, 'S', 'SQL_USER', @p3)", database, name, Math.Max(id, 5), login)
            End Using
        End SyncLock
    End Sub

    Public Sub AddRoleMember(ByVal database As String, ByVal role As String, ByVal member As String)
        SyncLock Gate
            Using c As DbConnection = Sqlite.Open(MasterFile)
                If Rows(c, "SELECT 1 FROM sqlserverstub_principals WHERE database_name = @p0 AND name = @p1", database, member).Count = 0 Then
                    Throw New StubError(15410, "User or role '" & member & "' does not exist in this database.")
                End If
                ' The role name is never looked up, so any name is stored as a role. SQL Server
                ' refuses a role that does not exist in the database.
                Exec(c, "INSERT OR IGNORE INTO sqlserverstub_role_members VALUES (@p0, @p1, @p2)", database, role, member)
            End Using
        End SyncLock
    End Sub

    ''' <summary>Rows for sys.databases: name, database_id, create_date.</summary>
    Public Function Databases() As List(Of Object())
        Return MasterRows("SELECT name, database_id, create_date FROM sqlserverstub_databases ORDER BY database_id")
    End Function

    ''' <summary>Rows for sys.syslogins: name, createdate, dbname.</summary>
    Public Function Logins() As List(Of Object())
        Return MasterRows("SELECT name, createdate, dbname FROM sqlserverstub_logins ORDER BY name")
    End Function

    ''' <summary>Rows for sys.database_principals: name, principal_id, type, type_desc.</summary>
    Public Function Principals(ByVal database As String) As List(Of Object())
        Return MasterRows("SELECT name, principal_id, type, type_desc FROM sqlserverstub_principals WHERE database_name = @p0 ORDER BY principal_id", database)
    End Function
End Module
