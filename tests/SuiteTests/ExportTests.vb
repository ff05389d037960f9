Imports System.Xml

''' <summary>
''' The export behind Start and "go", run through SqlExport.exe with its own command-line words.
''' </summary>
Public Class ExportTests
    ''' <summary>
    ''' Builds a till folder inside the environment and returns its path for the path= argument. The
    ''' folder holds the export settings, outlet settings with outlet 3 and mandant 2, two current
    ''' sales and one archived sale. Every call rewrites these files, so a test that changes one of
    ''' them must do so after calling this.
    ''' </summary>
    Private Function NewTill(ByVal Env As TestEnvironment, ByVal Mode As String, ByVal DataBase As String) As String
        Env.WriteFile("etc/sqlexport.ini", "[default]" & vbLf & "go = no" & vbLf & "exportmode = " & Mode & vbLf & "gdpdupath = gdpdu" & vbLf & "gdpduname = Musterfirma" & vbLf & "gdpdumedia = Kasse" & vbLf &
                      "[sqlserver]" & vbLf & "server = " & TestEnvironment.SqlServer & vbLf & "database = " & DataBase & vbLf & "user = " & TestEnvironment.SqlUser & vbLf & "password = " & TestEnvironment.SqlPassword & vbLf)
        Env.WriteFile("till/etc/outlets.ini", "[settings]" & vbLf & "outlet = 3" & vbLf & "mandant = 2" & vbLf)
        ' Prices are plain integers. The assertions expect the factor of 100 to turn 1250 into
        ' 12.50 and 99 into 0.99.
        Env.WriteFile("till/usr/data/sales.dat", "id=1" & vbTab & "plu=7" & vbTab & "price=1250" & vbLf & "id=2" & vbTab & "plu=8" & vbTab & "price=99" & vbLf)
        ' The archive holds a single day folder with one sale of plu 9. Only a from/to range that
        ' names that day reads it.
        Env.WriteFile("till/usr/archive/20261201/sales.dat", "id=1" & vbTab & "plu=9" & vbTab & "price=500" & vbLf)
        Return Path.Combine(Env.Folder, "till")
    End Function

    ''' <summary>
    ''' Opens its own connection on each call and closes it in Finally, even when the query throws.
    ''' Ordering by plu makes Rows(0) the plu 7 sale and Rows(1) the plu 8 sale.
    ''' </summary>
    Private Function ReadTable(ByVal DataBase As String, ByVal Table As String) As DataTable
        Dim Db As New TNetDB
        Assert.True(Db.Open(TestEnvironment.SqlServer, DataBase, True, TestEnvironment.SqlUser, TestEnvironment.SqlPassword))
        Try
            Return Db.GetPartTable("select * from [" & Table & "] order by [plu]")
        Finally
            Db.Close()
        End Try
    End Function

    <Fact>
    Public Sub CurrentShiftGoesToSqlServerAndASecondRunReplacesIt()
        Using Env As New TestEnvironment
            Dim DataBase As String = TestEnvironment.NewDatabaseName
            Dim Till As String = NewTill(Env, "sql", DataBase)
            Env.RunSqlExport("path=" & Till, "from=archive", "to=archive", "go")
            ' The second run reads no [default] section, so prices keep their default factor of 100.
            Dim Ini As String = Path.Combine(Env.Folder, "etc/sqlexport.ini")
            ' Keeps the text from "[sqlserver]" to the end, which cuts away the whole [default]
            ' section. Both reads see the same unchanged file, so the index fits the substring.
            File.WriteAllText(Ini, File.ReadAllText(Ini).Substring(File.ReadAllText(Ini).IndexOf("[sqlserver]")))
            ' This second export goes to the same database. The row count of 2 below shows that it
            ' replaces the first run's rows instead of adding to them.
            Env.RunSqlExport("path=" & Till, "from=archive", "to=archive", "go")
            Dim Sales As DataTable = ReadTable(DataBase, "sales")
            Assert.Equal(2, Sales.Rows.Count)
            ' 1250 divided by the factor 100 gives "12.50". EUR and mandant 2 still arrive
            ' although the [default] section is gone, so they come from the built-in default and
            ' from outlets.ini.
            Assert.Equal("12.50", Sales.Rows(0)("price"))
            Assert.Equal("EUR", Sales.Rows(0)("currency"))
            Assert.Equal("2", Sales.Rows(0)("mandant"))
            Assert.Equal("3", Sales.Rows(1)("outlet"))
            Assert.Contains("Tabelle sales: 2 Zeilen", Env.ReadLog)
        End Using
    End Sub

    <Fact>
    Public Sub ArchiveDaysCarryTheirDateAndAMissingDayIsLogged()
        Using Env As New TestEnvironment
            Dim DataBase As String = TestEnvironment.NewDatabaseName
            Dim Till As String = NewTill(Env, "sql", DataBase)
            ' The range covers two days, and only the first of them has an archive folder.
            Env.RunSqlExport("path=" & Till, "from=01.12.2026", "to=02.12.2026", "go")
            Dim Sales As DataTable = ReadTable(DataBase, "sales")
            Assert.Equal(1, Sales.Rows.Count)
            ' The date column carries the archive day, in the same day.month.year form as the from
            ' argument.
            Assert.Equal("01.12.2026", Sales.Rows(0)("date"))
            ' 500 divided by 100 gives "5.00". Only the archived sale lands in the table; the two
            ' current ones do not.
            Assert.Equal("5.00", Sales.Rows(0)("price"))
            Assert.Contains("Kein Archiv für den 02.12.2026", Env.ReadLog)
        End Using
    End Sub

    <Fact>
    Public Sub KeepColumnsLeavesOutFieldsWithoutAColumn()
        Using Env As New TestEnvironment
            Dim DataBase As String = TestEnvironment.NewDatabaseName
            Dim Till As String = NewTill(Env, "sql", DataBase)
            ' The first run creates the sales table with the columns of the original file: id, plu
            ' and price.
            Env.RunSqlExport("path=" & Till, "from=archive", "to=archive", "go")
            ' Rewrites the current sales with a waiter field that the existing table has no column
            ' for.
            Env.WriteFile("till/usr/data/sales.dat", "id=1" & vbTab & "plu=7" & vbTab & "waiter=Anna" & vbLf)
            ' With keepcolumns the table keeps its columns and the waiter field is dropped, but
            ' the row itself is still written.
            Env.RunSqlExport("path=" & Till, "from=archive", "to=archive", "keepcolumns", "go")
            Dim Sales As DataTable = ReadTable(DataBase, "sales")
            Assert.False(Sales.Columns.Contains("waiter"))
            Assert.Equal(1, Sales.Rows.Count)
            ' Without keepcolumns the table follows the new data, so the waiter column appears.
            Env.RunSqlExport("path=" & Till, "from=archive", "to=archive", "go")
            Assert.Equal("Anna", ReadTable(DataBase, "sales").Rows(0)("waiter"))
        End Using
    End Sub

    <Fact>
    Public Sub GdpduExportWritesCsvFilesAndTheirIndex()
        Using Env As New TestEnvironment
            ' The database name plays no part in gdpdu mode. Output goes to the gdpdupath folder
            ' under the environment.
            Dim Till As String = NewTill(Env, "gdpdu", "unused")
            Env.RunSqlExport("path=" & Till, "from=archive", "to=archive", "go")
            ' Substring(2) strips the one-digit id and its separator from each line. The rest
            ' shows a comma as the decimal sign, so 1250 becomes "12,50" and 99 becomes "0,99",
            ' followed by currency, mandant and outlet.
            Assert.Equal({"7;12,50;EUR;2;3", "8;0,99;EUR;2;3"}, File.ReadAllLines(Path.Combine(Env.Folder, "gdpdu/sales.csv")).Select(Function(l) l.Substring(2)).ToArray)
            Dim Index As New XmlDocument
            ' With no resolver, loading the index fetches no DTD or other external resource it may
            ' reference.
            Index.XmlResolver = Nothing
            Index.Load(Path.Combine(Env.Folder, "gdpdu/index.xml"))
            Assert.Equal("Musterfirma", Index.SelectSingleNode("/DataSet/DataSupplier/Name").InnerText)
            Assert.Equal("Kasse", Index.SelectSingleNode("/DataSet/Media/Name").InnerText)
            Dim Table As XmlNode = Index.SelectSingleNode("/DataSet/Media/Table[Name='sales']")
            Assert.Equal("sales.csv", Table.SelectSingleNode("URL").InnerText)
            ' The declared decimal symbol matches the comma in the CSV prices above.
            Assert.Equal(",", Table.SelectSingleNode("DecimalSymbol").InnerText)
            ' price is declared Numeric while plu is AlphaNumeric, even though the plu values are
            ' all digits.
            Assert.NotNull(Table.SelectSingleNode("VariableLength/VariableColumn[Name='price']/Numeric"))
            Assert.NotNull(Table.SelectSingleNode("VariableLength/VariableColumn[Name='plu']/AlphaNumeric"))
        End Using
    End Sub

    <Fact>
    Public Sub ADataPathWithoutDataOnlyLogs()
        Using Env As New TestEnvironment
            ' Settings and till are written, but the export is pointed at an empty folder. The
            ' return code of 0 shows that having no data is logged, not treated as an error.
            NewTill(Env, "sql", TestEnvironment.NewDatabaseName)
            Directory.CreateDirectory(Path.Combine(Env.Folder, "empty"))
            Assert.Equal(0, Env.RunSqlExport("path=" & Path.Combine(Env.Folder, "empty"), "from=archive", "to=archive", "go"))
            Assert.Contains("Keine Daten zum Exportieren", Env.ReadLog)
        End Using
    End Sub
End Class
