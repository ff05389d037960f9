' Keeps one SqlConnection for creating, opening and querying a SQL Server database. OpenDataBase
' and CreateDatabase each close the previous connection, open a new one and call ReadDBInfos,
' which records each table's column names in DataBaseContent for CreateTable to check. Every query
' then runs through one shared command object on that connection, and no multiple result sets are
' enabled. A reader from DataSetQuery must therefore be closed before the next query. The query
' methods catch failures, log them through NLog, store them in ErrorString and return False, 0 or
' Nothing instead of throwing.
Imports System.Data.SqlClient
Imports NLog
Public Class TDatabase

    ''' <summary>
    ''' Last failure message from the query methods, CreateDatabase and CreateUserLogin; it is never
    ''' cleared on success.
    ''' </summary>
    Private ErrorString As String
    Private DataBaseIsOpen As Boolean = False
    Private Connection As SqlConnection
    Private Structure TabellenDefintion
        Dim Typ As String
        Dim Formatstring As String
        Dim SQLSyntax As String
        Dim SqlDefault As String
        Dim TargetTable As String
        Dim TargetAttribut As String
    End Structure
    ''' <summary>
    ''' Declared without a type, so it is an Object and its members are bound late. One command
    ''' serves every query, and each call replaces CommandText and Connection.
    ''' </summary>
    Private DBKommando = New SqlCommand()
    Private DBAufbau As New TDynamicDictionary(Of String, TDynamicDictionary(Of String, TabellenDefintion))
    Private DataBaseContent As New TDynamicDictionary(Of String, TDynamicDictionary(Of String, Boolean))

    Public Shared Function QuoteName(ByVal Name As String) As String
        ' Closing brackets are doubled so the name stays one identifier: a]b becomes [a]]b].
        Return "[" & Replace(Name, "]", "]]") & "]"
    End Function

    Private Shared Function QuoteText(ByVal Text As String) As String
        ' Doubles single quotes for use inside a '...' literal that the caller writes itself: it's
        ' becomes it''s.
        Return Replace(Text, "'", "''")
    End Function

    Public Function DoQuery(ByVal str As String) As Boolean
        Dim ret As Boolean = False
        Try
            DBKommando.commandtext = str
            DBKommando.connection = Connection
            DBKommando.executenonquery()
            ret = True
        Catch ex As Exception
            ErrorString = "error in DoQuery! sql command >" & str & "< failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)

        End Try
        Return ret
    End Function
    Public Function IntegerQuery(ByVal str As String) As Double
        Dim ret As Double = 0
        Try
            DBKommando.commandtext = str
            DBKommando.connection = Connection
            ' ExecuteScalar gives the first column of the first row, converted to Double. A failed
            ' query, no row or a value that cannot convert, such as DBNull, leaves 0.
            ret = DBKommando.executescalar

        Catch ex As Exception
            ErrorString = "error in IntegerQuery ! sql command >" & str & "< failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)

        End Try
        Return ret


    End Function

    Public Function DataSetQuery(ByVal str As String) As SqlDataReader

        Dim ret As SqlDataReader = Nothing

        Try

            DBKommando.commandtext = str
            DBKommando.connection = Connection
            ' The reader stays open on the shared connection until the caller closes it; a failure
            ' returns Nothing.
            ret = DBKommando.executereader

        Catch ex As Exception
            ErrorString = "error in DataSetSQL-Query ! sql command >" & str & "< failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Replaces ReadTable with a new table even when the query fails. Columns are created when the
    ''' first row arrives, so a result without rows gives a table without columns. Each column gets
    ''' DataColumn's default type, String, so values are stored as text. The reader is closed in
    ''' Finally, while errors in the loop, such as duplicate column names after lowercasing, reach
    ''' the caller.
    ''' </summary>
    Public Sub ReadDataTable(ByVal SelectCommand As String, ByRef ReadTable As DataTable, Optional ByVal ConvertColumnNameToLowerCase As Boolean = False)
        Dim reader As SqlDataReader
        Dim Column As DataColumn
        Dim columnname As String
        Dim first As Boolean = True
        Dim i As Integer
        Dim row As DataRow
        ReadTable = New DataTable
        reader = DataSetQuery(SelectCommand)
        ' A failed query has been logged by DataSetQuery and leaves the table empty.
        If reader Is Nothing Then Exit Sub
        Try
            Do While (reader.Read())
                i = 0
                If (first) Then
                    first = False
                    While i < reader.FieldCount
                        columnname = reader.GetName(i)
                        If ConvertColumnNameToLowerCase Then columnname = columnname.ToLower
                        Column = New DataColumn(columnname)
                        ReadTable.Columns.Add(Column)
                        i += 1
                    End While
                End If
                row = ReadTable.NewRow
                i = 0
                While i < reader.FieldCount
                    columnname = reader.GetName(i)
                    If ConvertColumnNameToLowerCase Then columnname = columnname.ToLower
                    row(columnname) = reader(i)
                    i += 1
                End While

                ReadTable.Rows.Add(row)


            Loop
        Finally
            reader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds DataBaseContent from the server. GetSchema("Tables") gives one row per table or
    ''' view, and the inner loop acts only on its TABLE_NAME cell. A SELECT * is opened for each
    ''' table just to read column names from GetSchemaTable, and it is closed before the next one,
    ''' because the connection allows one open reader.
    ''' </summary>
    Private Sub ReadDBInfos()

        DBAufbau.Clear()
        DataBaseContent.Clear()
        Dim table As DataTable = Connection.GetSchema("Tables")
        For Each row As DataRow In table.Rows

            For Each column As DataColumn In table.Columns

                If column.ColumnName = "TABLE_NAME" Then
                    Dim tablename As String = row(column)
                    ' Schema and table name are both bracket-quoted, but DataBaseContent is keyed
                    ' by the table name alone.
                    Dim loadcommand As String = "SELECT * FROM " & QuoteName(row("TABLE_SCHEMA")) & "." & QuoteName(tablename)
                    Dim loadResult As SqlDataReader = DataSetQuery(loadcommand)
                    Dim schema As DataTable = loadResult.GetSchemaTable
                    Dim ColumnName As String
                    For Each columnrow As DataRow In schema.Rows
                        ColumnName = columnrow("ColumnName")
                        DataBaseContent(tablename)(ColumnName) = True
                    Next

                    loadResult.Close()

                End If

            Next

        Next

    End Sub

    Public Function OpenDataBase(ByVal DataBaseName As String, ByVal ServerName As String, ByVal LoginUsePassword As Boolean, Optional ByVal LoginName As String = "", Optional ByVal LoginPassword As String = "") As Boolean

        'When Server and Data source on the same machine use (local)

        Dim stringBuilder As New SqlConnectionStringBuilder
        Dim ErrorBuilder As String
        Dim ret As Boolean = False
        'closes old open databases
        CloseDatabase()
        stringBuilder.DataSource = ServerName
        stringBuilder.InitialCatalog = DataBaseName
        stringBuilder.UserID = LoginName
        stringBuilder.Password = LoginPassword
        stringBuilder.IntegratedSecurity = Not LoginUsePassword

        Dim connectionString As String = stringBuilder.ConnectionString

        Connection = New SqlConnection(connectionString)
        Try
            Connection.Open()
            ret = True
            DataBaseIsOpen = True
            ReadDBInfos()
        Catch ex As Exception
            ErrorBuilder = "Error Opening Database " & DataBaseName & " at server " & ServerName & "failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorBuilder, ex)
        End Try
        Return ret

    End Function
    Public Sub CloseDatabase()
        If DataBaseIsOpen Then
            Connection.Close()
            Connection.Dispose()
            DataBaseIsOpen = False
        End If

    End Sub


    ''' <summary>
    ''' Connects to the server without choosing a database, creates DataBaseName if sys.databases
    ''' does not list it, then switches the connection to it with USE. The connection stays open
    ''' afterwards, ready for CreateUserLogin and queries on that database.
    ''' </summary>
    Public Function CreateDatabase(ByVal DataBaseName As String, ByVal ServerName As String, ByVal MasterLoginUsePassword As Boolean, Optional ByVal MasterLoginName As String = "", Optional ByVal MasterLoginPassword As String = "") As Boolean
        'When Server and Data source on the same machine use (local)
        Dim stringBuilder As New SqlConnectionStringBuilder
        Dim connectionString As String
        Dim Databasecount As Integer
        'closes old open databases
        CloseDatabase()

        stringBuilder.DataSource = ServerName
        stringBuilder.IntegratedSecurity = Not MasterLoginUsePassword
        stringBuilder.UserID = MasterLoginName
        stringBuilder.Password = MasterLoginPassword
        connectionString = stringBuilder.ConnectionString


        Connection = New SqlConnection(connectionString)
        Try
            Connection.Open()
            DataBaseIsOpen = True
        Catch ex As Exception
            ErrorString = "Could not create Database with " & ServerName & " failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
            Databasecount = 0
            Return False
        End Try
        DoQuery("USE MASTER")

        ' The name is compared as a quoted literal; because a failed count returns 0, it also
        ' leads to CREATE DATABASE.
        Databasecount = IntegerQuery("SELECT Count(*) FROM sys.databases WHERE [name]='" & QuoteText(DataBaseName) & "'")
        If Databasecount = 0 Then
            If Not DoQuery("CREATE DATABASE " & QuoteName(DataBaseName)) Then Return False
        End If
        ' USE switches this connection to the named database, so later queries and ReadDBInfos run
        ' there. A failed CREATE or USE gives False.
        If Not DoQuery("USE " & QuoteName(DataBaseName)) Then Return False
        ReadDBInfos()
        Return True
    End Function
    ''' <summary>
    ''' Works on two levels: the server login in sys.syslogins, and the user in the database the
    ''' connection currently uses, which gets db_owner. Each object is created only when its count
    ''' is 0, so repeated calls skip existing ones. DoQuery and IntegerQuery catch their own errors,
    ''' so True means no exception reached this method, not that every statement succeeded.
    ''' </summary>
    Public Function CreateUserLogin(ByVal LoginName As String, ByVal LoginPassword As String) As Boolean

        Dim usercount As Integer
        Try

            usercount = IntegerQuery("SELECT Count(*) FROM sys.syslogins WHERE [name]='" & QuoteText(LoginName) & "'")
            If usercount = 0 Then
                DoQuery("CREATE LOGIN " & QuoteName(LoginName) & " WITH PASSWORD = '" & QuoteText(LoginPassword) & "';")
            End If
            usercount = IntegerQuery("SELECT Count(*) FROM sys.database_principals WHERE [name]='" & QuoteText(LoginName) & "'")

            If usercount = 0 Then

                DoQuery("CREATE USER " & QuoteName(LoginName) & " FOR LOGIN " & QuoteName(LoginName) & ";")
                DoQuery("EXEC sp_addrolemember N'db_owner', N'" & QuoteText(LoginName) & "'")
            End If
        Catch ex As Exception
            ErrorString = "Error Creating User" & LoginName & " failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
            Return False
        End Try

        Return True
    End Function
    Private Sub CreateTable(ByVal Tabellenname As String, ByVal ColumnName As String, Optional ByVal OrgTable As String = "", Optional ByVal OrgColumn As String = "")
        Dim sql As String

        If OrgTable = "" Then OrgTable = Tabellenname


        If OrgColumn = "" Then OrgColumn = ColumnName
        '--------------------------------------erst mal ist der Table mit der englischen Bezeichnung anzulegen
        If DataBaseContent(Tabellenname)(ColumnName) = False Then
            ' The column type clause comes from DBAufbau for OrgTable and OrgColumn, which default
            ' to the target table and column, so one definition can be reused under another table
            ' name.
            sql = "CREATE Table [" & Tabellenname & "] ( " & ColumnName & " " & DBAufbau(OrgTable)(OrgColumn).SQLSyntax & " )  "
            DoQuery(sql)
            DataBaseContent(Tabellenname)(ColumnName) = True

        End If
    End Sub
    ''' <summary>
    ''' Looks only at DBAufbau, not the server: a table counts as existing when its id_num column
    ''' definition has a Typ. The function declares no return type, so it returns Object.
    ''' </summary>
    Function TableExists(ByVal Tablename As String)
        Dim TableIsFound As Boolean = False

        Dim ColumnName As String
        ColumnName = "id_num"
        If DBAufbau(Tablename)(ColumnName).Typ Is Nothing Then
            TableIsFound = False
        Else
            TableIsFound = True
        End If

        Return TableIsFound

    End Function

    Public Sub CheckTable(ByVal VirtTablename As String)

        MsgBox("Not implemented yet")
    End Sub
End Class
