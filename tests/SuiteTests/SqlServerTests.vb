' Tests of TDatabase and TNetDB against the SQL Server stand-in (stubs/SqlServer), which the test
' command starts on 127.0.0.1 port 14333 with the administrator sa / Stand-in-1.
Imports System.Reflection

Public Class SqlServerTests

    ''' <summary>What OpenDataBase read of the schema: table name to column names.</summary>
    Private Shared Function SchemaOf(ByVal Db As TDatabase) As TDynamicDictionary(Of String, TDynamicDictionary(Of String, Boolean))
        ' Reads the private instance field DataBaseContent by reflection, so the test sees the
        ' schema without a public accessor; if the field is renamed, GetField returns Nothing and
        ' the next line throws.
        Dim Field As FieldInfo = GetType(TDatabase).GetField("DataBaseContent", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return DirectCast(Field.GetValue(Db), TDynamicDictionary(Of String, TDynamicDictionary(Of String, Boolean)))
    End Function

    <Fact>
    Public Sub DatabaseIsCreatedWithALoginAndReadBackThroughTheNewLogin()
        Dim DataBase As String = TestEnvironment.NewDatabaseName
        Dim Login As String = DataBase & "_user"
        Dim Creator As New TDatabase
        Assert.True(Creator.CreateDatabase(DataBase, TestEnvironment.SqlServer, True, TestEnvironment.SqlUser, TestEnvironment.SqlPassword))
        ' The password contains a single quote, so CreateUserLogin must cope with quoting;
        ' OpenDataBase later has to be given exactly the same string.
        Assert.True(Creator.CreateUserLogin(Login, "Pass'" & DataBase))
        Assert.Equal(1.0, Creator.IntegerQuery("SELECT Count(*) FROM sys.syslogins WHERE [name]='" & Login & "'"))
        ' Besides the server login, a principal of that name must exist in the new database, so
        ' the login is mapped to a user there.
        Assert.Equal(1.0, Creator.IntegerQuery("SELECT Count(*) FROM sys.database_principals WHERE [name]='" & Login & "'"))
        Assert.True(Creator.DoQuery("CREATE TABLE [kunden] ([id] INT, [name] NVARCHAR(40))"))
        Assert.True(Creator.DoQuery("INSERT INTO [kunden] ([id], [name]) VALUES (1, N'Anna'), (2, N'O''Neil')"))
        ' Inside brackets "]]" stands for one "]", so this table is named alt]kunden; the schema
        ' check further down expects the unescaped name.
        Assert.True(Creator.DoQuery("CREATE TABLE [alt]]kunden] ([nr] INT)"))
        ' A failing statement is reported as False rather than thrown.
        Assert.False(Creator.DoQuery("INSERT INTO [nothere] ([id]) VALUES (1)"))
        Creator.CloseDatabase()

        Dim Db As New TDatabase
        ' Opens through the new login, not the administrator, so schema reading and queries must
        ' work with that login's rights.
        Assert.True(Db.OpenDataBase(DataBase, TestEnvironment.SqlServer, True, Login, "Pass'" & DataBase))
        Assert.True(SchemaOf(Db).ContainsKey("kunden"))
        Assert.True(SchemaOf(Db)("alt]kunden")("nr"))
        ' Columns are expected in the order the table defines them.
        Assert.Equal({"id", "name"}, SchemaOf(Db)("kunden").Keys.ToArray)
        Assert.Equal(2.0, Db.IntegerQuery("SELECT COUNT(*) FROM [kunden]"))
        Dim Reader As SqlClient.SqlDataReader = Db.DataSetQuery("SELECT [name] FROM [kunden] WHERE [id] = 2")
        Assert.True(Reader.Read)
        Assert.Equal("O'Neil", Reader.GetString(0))
        Reader.Close()
        Dim Table As DataTable = Nothing
        ' The query names [ID] and [Name] while rows are read as "id" and "name", and the INT id
        ' is expected as the text "1".
        Db.ReadDataTable("SELECT [ID], [Name] FROM [kunden] ORDER BY [id]", Table, True)
        Assert.Equal(2, Table.Rows.Count)
        Assert.Equal("1", Table.Rows(0)("id"))
        Assert.Equal("Anna", Table.Rows(0)("name"))
        ' After a failing query the same variable is expected to hold an empty table, not the
        ' earlier rows.
        Db.ReadDataTable("SELECT [name] FROM [nothere]", Table)
        Assert.Equal(0, Table.Rows.Count)
        Db.CloseDatabase()
        ' An empty database name makes CreateDatabase return False.
        Assert.False(New TDatabase().CreateDatabase("", TestEnvironment.SqlServer, True, TestEnvironment.SqlUser, TestEnvironment.SqlPassword))
    End Sub

    <Fact>
    Public Sub NetDBRefusesAWrongPasswordAndReadsAWholeTable()
        Dim DataBase As String = TestEnvironment.NewDatabaseName
        Dim Creator As New TDatabase
        Assert.True(Creator.CreateDatabase(DataBase, TestEnvironment.SqlServer, True, TestEnvironment.SqlUser, TestEnvironment.SqlPassword))
        Assert.True(Creator.DoQuery("CREATE TABLE [artikel] ([id] INT, [text] NVARCHAR(40), [preis] FLOAT)"))
        Assert.True(Creator.DoQuery("INSERT INTO [artikel] VALUES (1, N'Tee', 2.5), (2, N'Kaffee', NULL)"))
        Creator.CloseDatabase()

        Dim Db As New TNetDB
        ' A wrong password yields False and leaves IsOpen False.
        Assert.False(Db.Open(TestEnvironment.SqlServer, DataBase, True, TestEnvironment.SqlUser, "wrong"))
        Assert.False(Db.IsOpen)
        Assert.True(Db.Open(TestEnvironment.SqlServer, DataBase, True, TestEnvironment.SqlUser, TestEnvironment.SqlPassword))
        Dim Table As DataTable = Db.GetTable("artikel")
        ' The table is checked after Close, so GetTable's rows stay usable without the connection.
        Db.Close()
        Assert.Equal(2, Table.Rows.Count)
        ' Unlike ReadDataTable above, values keep their column types: INT, FLOAT, and NULL as
        ' DBNull.Value.
        Assert.Equal(1, Table.Rows(0)("id"))
        Assert.Equal("Tee", Table.Rows(0)("text"))
        Assert.Equal(2.5, Table.Rows(0)("preis"))
        Assert.Equal(DBNull.Value, Table.Rows(1)("preis"))
    End Sub
End Class
