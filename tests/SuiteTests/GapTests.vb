Imports ClassLibrary.TData2

''' <summary>
''' The parts the first commit left out or left empty, each through the class that uses them.
''' </summary>
Public Class GapTests
    <Fact>
    Public Sub StartSettingsComeFromTheIniFileTheCommandLineAndTheDataPath()
        Using Env As New TestEnvironment
            ' The ini supplies currency, mandant, outlet and a relative data path. The expected
            ' log shows mandant 4 taken from here, outlet 6 overridden by the till's outlets.ini,
            ' and currency CHF overridden by the command line.
            Env.WriteFile("etc/sqlexport.ini", "[default]" & vbLf & "go = no" & vbLf & "exportmode = gdpdu" & vbLf & "gdpdupath = out" & vbLf & "currency = CHF" & vbLf & "mandant = 4" & vbLf & "outlet = 6" & vbLf & "path = till" & vbLf)
            ' The section name differs in case and the value carries a trailing "; Filiale"
            ' comment. Outlet 5 in the log shows that both are handled.
            Env.WriteFile("till/etc/outlets.ini", "[Settings]" & vbLf & "outlet = 5 ; Filiale" & vbLf)
            Env.WriteFile("till/usr/data/sales.dat", "id=1" & vbTab & "price=100" & vbLf)
            ' No path= argument is given, so the till folder comes from the ini's path entry.
            Env.RunSqlExport("currency=USD", "from=archive", "to=archive", "go")
            Assert.Contains("mandant=4 outlet=5 währung=USD modus=gdpdu", Env.ReadLog)
            ' The price of 100 becomes "1,00" through the factor of 100. Here the id stays at the
            ' start of the line.
            Assert.Equal("1;1,00;USD;4;5", File.ReadAllText(Path.Combine(Env.Folder, "out/sales.csv")).Trim)
        End Using
    End Sub

    <Fact>
    Public Sub IniFileLoadsReadsWritesAndSaves()
        Using Env As New TestEnvironment
            ' The file has a leading comment line and an inline comment after the Name value.
            ' Lookups below use a different case for the section and key than the file does.
            Env.WriteFile("etc/shop.ini", "; Kasse" & vbLf & "[Shop]" & vbLf & "Name = Café ; Hauptkasse" & vbLf & "Tables = 12" & vbLf & "Open = true" & vbLf)
            Dim Ini As New TIniFile
            ' A bare name finds etc/shop.ini in the working directory, the same file the second
            ' load opens by full path.
            Assert.True(Ini.Load("shop"))
            ' The value comes back trimmed, without its "; Hauptkasse" comment. The section and
            ' key match regardless of case.
            Assert.Equal("Café", Ini.GetString("shop", "NAME"))
            Assert.Equal(12, Ini.GetLong("Shop", "tables"))
            Assert.True(Ini.GetBoolean("Shop", "Open"))
            Assert.Equal("none", Ini.GetString("Other", "Name", "none"))
            ' Setting a key in a section that does not exist adds the section. After saving it
            ' appears after Shop.
            Assert.True(Ini.SetString("Other", "Printer", "PDF"))
            Assert.Empty(Ini.GetSectionLines("Fehlt"))
            ' A fresh, unloaded TIniFile gives an empty list instead of failing.
            Assert.Empty(New TIniFile().GetSectionLines("Shop"))
            Assert.True(Ini.Save("shop"))
            Dim Again As New TIniFile
            Assert.True(Again.Load(Path.Combine(Env.Folder, "etc/shop.ini"), True))
            Assert.Equal({"Shop", "Other"}, Again.GetSections)
            Assert.Equal("PDF", Again.GetString("other", "printer"))
            ' Entries come back as key=value, without the spaces around "=" and without the
            ' trailing comment.
            Assert.Equal({"Name=Café", "Tables=12", "Open=true"}, Again.GetEntryList("Shop"))
            ' Load returns False when no file exists for the name.
            Assert.False(Again.Load("missing"))
        End Using
    End Sub

    <Fact>
    Public Sub CounterFileSetsGetsIncrementsAndResets()
        Using Env As New TestEnvironment
            ' Both counters share one file, each under its own key.
            Dim Bons As New TCounterFile(Path.Combine(Env.Folder, "var/counter"), "counter.dat", "bon")
            Dim Invoices As New TCounterFile(Path.Combine(Env.Folder, "var/counter"), "counter.dat", "invoice")
            Assert.Equal(0, Bons.GetCounter)
            ' GetAndIncrementCounter returns the value after the increment: 0 becomes 1, and later
            ' 41 becomes 42.
            Assert.Equal(1, Bons.GetAndIncrementCounter)
            Invoices.SetCounter(41)
            Assert.Equal(42, Invoices.GetAndIncrementCounter)
            ' Incrementing the invoice counter leaves the bon counter at 1.
            Assert.Equal(1, Bons.GetCounter)
            ' Resetting through the bon counter also brings the invoice counter back to 0, so
            ' Reset clears the shared file and not just one key.
            Bons.Reset()
            Assert.Equal(0, Invoices.GetCounter)
        End Using
    End Sub

    <Fact>
    Public Sub DongleInfoStaysEmptyWhenTheLicenceServerRefuses()
        Dim Dongle As New TDongle
        ' After the server refuses, every field of DongleInfo keeps its zero or False value.
        Dongle.ReadDongleInfo("127.0.0.1", TestEnvironment.LicencePort)
        Assert.Equal(0, Dongle.DongleInfo.DongleNr)
        Assert.All(Dongle.DongleInfo.CounterValue, Sub(c) Assert.Equal(0, c))
        Assert.All(Dongle.DongleInfo.OptionValue, Sub(o) Assert.Equal(0, o))
        Assert.False(Dongle.DongleInfo.IsDemo)
        ' On a port where nothing listens, ReadDongleInfo returns False.
        Assert.False(New TDongle().ReadDongleInfo("127.0.0.1", TestEnvironment.FreePort))
    End Sub

    <Fact>
    Public Sub NetDBReadsPartsEntriesAndWalksATable()
        Dim DataBase As String = TestEnvironment.NewDatabaseName
        Dim Creator As New TDatabase
        ' Each run gets a new database, so the fixed table name cannot collide with earlier runs.
        Assert.True(Creator.CreateDatabase(DataBase, TestEnvironment.SqlServer, True, TestEnvironment.SqlUser, TestEnvironment.SqlPassword))
        Assert.True(Creator.DoQuery("CREATE TABLE [plu] ([id] INT, [name] NVARCHAR(40))"))
        ' The rows are inserted out of id order; the walk below still returns them by id.
        Assert.True(Creator.DoQuery("INSERT INTO [plu] ([id], [name]) VALUES (3, N'Tee'), (1, N'Kaffee'), (2, N'Kuchen')"))
        Creator.CloseDatabase()
        Dim Db As New TNetDB
        Assert.True(Db.Open(TestEnvironment.SqlServer, DataBase, True, TestEnvironment.SqlUser, TestEnvironment.SqlPassword))
        Assert.Equal(2, Db.GetPartTable("select * from [plu] where [id] > 1").Rows.Count)
        ' GetEntry looks a row up by id. An id with no row gives Nothing.
        Assert.Equal("Kuchen", Db.GetEntry("plu", 2)("name"))
        Assert.Null(Db.GetEntry("plu", 9))
        Dim Names As New List(Of String)
        Dim LastItem As Object = Nothing
        Dim NextItem As Object = Nothing
        ' GetNextEntry takes the previous key and hands back the following key through NextItem.
        ' Starting from Nothing yields the first row, and feeding NextItem back as LastItem walks
        ' on until no row is left.
        Dim Row As DataRow = Db.GetNextEntry("plu", LastItem, NextItem)
        While Row IsNot Nothing
            Names.Add(Row("name"))
            LastItem = NextItem
            Row = Db.GetNextEntry("plu", LastItem, NextItem)
        End While
        Assert.Equal({"Kaffee", "Kuchen", "Tee"}, Names)
        ' After the last row NextItem is Nothing, which is what ends the walk.
        Assert.Null(NextItem)
        ' Locking and unlocking id 2 must not throw, and all three rows remain readable
        ' afterwards.
        Db.LockRecord("plu", 2)
        Db.UnLockRecord("plu", 2)
        Assert.Equal(3, Db.GetTable("plu").Rows.Count)
        Db.Close()
    End Sub

    <Fact>
    Public Sub Data2ValuesRoundTripThroughXml()
        Using Env As New TestEnvironment
            Dim Count As New TBaseData.TInteger
            Count.Value = 4711
            Dim Text As New TBaseData.TString
            Text.Value = "Coca-Cola"
            Dim Price As New TBaseData.TNumber
            Price.Value = 2.5D
            ' Each value is saved to the same file and loaded back. The loaded object has the
            ' saved value's type, so the XML records the type as well as the value.
            For Each Value As TValue In {Count, Text, Price}
                TBaseData.SaveXML(Value, "value.xml")
                Dim Loaded As TValue = TBaseData.LoadXML("value.xml")
                Assert.IsType(Value.GetType, Loaded)
                Assert.Equal(Value.Value, Loaded.Value)
            Next
            ' The test routine saves a level holding one article.
            Call New TData2.test().b()
            ' The test routine's b() writes zwang.xml into the working directory, which is the
            ' environment folder.
            Dim Level As TData2.TZwangEbene = TBaseData.LoadXML("zwang.xml")
            Assert.Equal(1L, Level.Content.Level.Value)
            Assert.Equal("Plu 200", Level.Content.Articles.Single().Text.Value)
            Dim List As New TBaseData.TList(Of TBaseData.TInteger)
            List.Add(Count)
            ' TList keeps the added object itself, not a copy.
            Assert.Same(Count, List.Value(0))
        End Using
    End Sub
End Class
