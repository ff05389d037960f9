' Tests of TCrystalWindow as a calling program uses it, on the Crystal Reports stand-in
' (stubs/CrystalDecisions, plain text rendering). Each test works in its own temp folder, which is
' the working directory while it runs: reports and inis in "rpt", list files in "var".
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports CrystalDecisions.Windows.Forms

Public Class CrystalWindowTests
    Inherits TestEnvironment

    ''' <summary>
    ''' Report definition in line form, joined with vbLf: table Kunden_txt with three typed fields.
    ''' KundenIni maps list Kunden to the columns Nr;Name;Aktiv, and that order becomes the header
    ''' and column order of var/Kunden.txt.
    ''' </summary>
    Private Const KundenRpt As String =
        "table Kunden_txt" & vbLf & "field Nr int32sfield" & vbLf & "field Name stringfield" & vbLf & "field Aktiv booleanfield"
    Private Const KundenIni As String = "[Kunden]" & vbLf & "Kunden=Nr;Name;Aktiv"

    ''' <summary>
    ''' Folder is the working directory during a test, so the relative paths "rpt/..." and "var/..."
    ''' used below land in these two folders.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(Folder, "rpt"))
        Directory.CreateDirectory(Path.Combine(Folder, "var"))
    End Sub

    ''' <summary>Writes rpt/&lt;name&gt;.rpt and rpt/&lt;name&gt;.ini (Settings report=&lt;name&gt; plus the given sections).</summary>
    Private Shared Sub WriteReport(name As String, rpt As String, ini As String)
        ' Both files end with vbLf. The ini always opens with a [Settings] section naming the
        ' report, followed by the caller's sections.
        File.WriteAllText("rpt/" & name & ".rpt", rpt & vbLf)
        File.WriteAllText("rpt/" & name & ".ini", "[Settings]" & vbLf & "report=" & name & vbLf & ini & vbLf)
    End Sub

    Private Shared Function NewWindow() As TCrystalWindow
        ' Reports and inis are read from rpt, list files go to var, and DataPath "." lets the
        ' maintenance test keep its usr/data folder in the test folder.
        Return New TCrystalWindow With {.RptPath = "rpt", .OdbcPath = "var", .DataPath = "."}
    End Function

    ''' <summary>
    ''' Every export goes to the same var/report.pdf. Since rendering is plain text, the file can be
    ''' read back as a string and searched.
    ''' </summary>
    Private Shared Function Export(window As TCrystalWindow) As String
        Dim name As String = "var/report.pdf"
        window.ExportReport(name, "pdf")
        Return File.ReadAllText(name)
    End Function

    Private Shared Function Viewer(window As Form) As CrystalReportViewer
        ' Single throws unless exactly one viewer is present, so a wrong window layout fails the
        ' test instead of reading another control.
        Return window.Controls.OfType(Of CrystalReportViewer)().Single()
    End Function

    Private Shared Function ShownText(window As Form) As String
        Return Viewer(window).Controls.OfType(Of TextBox)().Single().Text
    End Function

    ''' <summary>
    ''' Runs show, which opens a TCrystalWindow modally; while it is open, look runs on it and the
    ''' window is closed. Returns False if no window opened.
    ''' </summary>
    Private Shared Function WhileShown(show As Action, look As Action(Of TCrystalWindow)) As Boolean
        ' The Forms timer ticks only while a message loop runs, which here means during the modal
        ' loop that show starts.
        Dim seen As Boolean = False
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick,
                Sub()
                    Dim window = Application.OpenForms.OfType(Of TCrystalWindow)().FirstOrDefault(Function(f) f.Visible)
                    If window Is Nothing Then Return
                    ' Stopped before look runs, so a later tick cannot hand the same window to
                    ' look a second time.
                    timer.Stop()
                    seen = True
                    Try
                        look(window)
                    Finally
                        ' Closing in Finally ends the modal loop even when look throws; without it
                        ' show would never return and the test would hang.
                        window.Close()
                    End Try
                End Sub
            timer.Start()
            show()
        End Using
        ' If show returns without opening a visible window, no tick found one and seen stays
        ' False.
        Return seen
    End Function

    <Fact>
    Public Sub InitFilesAddEntryCloseFiles_WriteTheListFileAndTheReportRows()
        WriteReport("Kunden", KundenRpt, KundenIni)
        Dim window = NewWindow()

        Assert.True(window.InitFiles("Kunden.ini", True))
        ' "Meier;Co" contains the list file's column separator, so it is written as "Meier:Co"
        ' (see the expected row). The text "yes" for the boolean field Aktiv renders as True in
        ' the export.
        window.AddEntry("Kunden", New Dictionary(Of String, String) From {{"Nr", "7"}, {"Name", "Meier;Co"}, {"Aktiv", "yes"}})
        window.CloseFiles()

        Assert.Equal({"Nr;Name;Aktiv", "7;Meier:Co;yes"}, File.ReadAllLines("var/Kunden.txt"))
        Assert.Contains("7 | Meier:Co | True", Export(window))
    End Sub

    <Fact>
    Public Sub ShowMaintanceDataReport_ShowsTheDatEntriesThroughTheReportsListFile()
        Directory.CreateDirectory("usr/data")
        ' Keys of an entry are tab-separated key=value pairs in any order; the second line lists
        ' Name before Nr. The list file still follows the ini order Nr;Name.
        File.WriteAllLines("usr/data/artikel.dat", {"Nr=1" & vbTab & "Name=Schraube", "Name=Mutter;Größe M6" & vbTab & "Nr=2"})
        ' The report reads its table from its own data source, the list file that the window writes.
        WriteReport("Stamm", "table Artikel_txt" & vbLf & "field Nr int32sfield" & vbLf & "field Name stringfield" & vbLf & "source var/Artikel.txt",
                    "[Stamm]" & vbLf & "Artikel=Nr;Name")
        Dim window = NewWindow()
        window.DirectDataBaseReport = True
        Dim shown As String = Nothing

        Assert.True(WhileShown(Sub() window.ShowMaintanceDataReport("rpt/Stamm.ini"), Sub(w) shown = ShownText(w)))

        ' The list file is read as code page 850, the encoding in which "Größe" is expected to be
        ' stored.
        Assert.Equal({"Nr;Name", "1;Schraube", "2;Mutter:Größe M6"}, File.ReadAllLines("var/Artikel.txt", Text.Encoding.GetEncoding(850)))
        ' In the viewer text, rows are indented by two spaces, separated by CRLF and followed by a
        ' row count.
        Assert.Contains("1 | Schraube" & vbCrLf & "  2 | Mutter:Größe M6" & vbCrLf & "  (2 rows)", shown)
    End Sub

    <Fact>
    Public Sub ExportReport_ReplacesDateAndWritesRowsOfTheListFile()
        ' The report table is no list of the ini, so its rows come from var/Artikel.txt.
        WriteReport("Artikel", "table Artikel_txt" & vbLf & "field Nr int32sfield" & vbLf & "field Name stringfield", "[Artikel]")
        ' The list file is written by the test itself, header line first, and InitFiles with False
        ' is expected to leave it in place.
        File.WriteAllLines("var/Artikel.txt", {"Nr;Name", "1;Schraube", "2;Mutter"})
        Dim window = NewWindow()
        window.InitFiles("Artikel.ini", False)
        ' ExportReport gets name by reference and replaces [&date] with today's yyyyMMdd, so
        ' Artikel_[&date].doc becomes Artikel_ plus the eight digits .doc. The format "DOC" is
        ' given in upper case.
        Dim name As String = "var/Artikel_[&date].doc"

        window.ExportReport(name, "DOC")

        Assert.Equal("var/Artikel_" & Now.ToString("yyyyMMdd") & ".doc", name)
        Assert.Contains("2 | Mutter", File.ReadAllText(name))
    End Sub

    <Fact>
    Public Sub PrintReport_PrintsOnTheCupsPdfPrinter()
        ' Fails at once with this message when no printer queue named PDF is installed.
        Assert.True(PrinterSettings.InstalledPrinters.Cast(Of String)().Contains("PDF"), "CUPS queue PDF (cups-pdf) is not set up")
        Dim outFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "PDF")
        ' Files already in the output folder are recorded, so only a file that appears after
        ' printing counts.
        Dim before = If(Directory.Exists(outFolder), Directory.GetFiles(outFolder), {})
        WriteReport("Kunden", KundenRpt, KundenIni)
        Dim window = NewWindow()
        window.InitFiles("Kunden.ini", False)
        window.AddEntry("Kunden", New Dictionary(Of String, String) From {{"Nr", "1"}, {"Name", "Gedruckt"}})

        window.PrintReport("PDF")

        Dim printed As String = Nothing
        ' Polls up to 60 times at 500 ms, giving the print job about 30 seconds to produce its
        ' file.
        For i = 1 To 60
            If Directory.Exists(outFolder) Then printed = Directory.GetFiles(outFolder).Except(before).FirstOrDefault()
            If printed IsNot Nothing Then Exit For
            Threading.Thread.Sleep(500)
        Next
        Assert.NotNull(printed)
        ' A short extra wait before reading, since the file may still be growing when it first
        ' appears.
        Threading.Thread.Sleep(500)
        Assert.StartsWith("%PDF", File.ReadAllText(printed))
        File.Delete(printed)
    End Sub

    <Fact>
    Public Sub SaveParameterFields_SavesTheValuesOfThePARAMGroup()
        ' Two parameter groups are written. Only PARAM_2 is selected below, so "Titel=falsch" from
        ' PARAM_0 must not appear in the saved file.
        WriteReport("Kunden", KundenRpt & vbLf & "parameter Titel stringfield" & vbLf & "parameter Anzahl numberfield",
                    KundenIni & vbLf & "[PARAM_2]" & vbLf & "Titel=Kundenliste" & vbLf & "Anzahl=3" & vbLf & "[PARAM_0]" & vbLf & "Titel=falsch")
        Dim window = NewWindow()
        window.InitFiles("Kunden.ini", False)
        window.CrystalParameterGroupId = 2

        ' The window is closed as soon as it is seen; the parameter values read while displaying
        ' stay available for saving afterwards.
        Assert.True(WhileShown(AddressOf window.DisplayReport, Sub(w) Return))
        Assert.True(window.SaveParameterFields("var/param.txt"))

        ' Each parameter is saved as name~value in report order, and the trailing "" expects the
        ' file to end with an empty line.
        Assert.Equal({"Titel~Kundenliste", "Anzahl~3", ""}, File.ReadAllLines("var/param.txt"))
    End Sub

    <Fact>
    Public Sub FilterIds_BecomeTheValuesOfRepFilterId()
        WriteReport("Kunden", KundenRpt & vbLf & "parameter rep_filter_id numberfield", KundenIni)
        Dim window = NewWindow()
        window.InitFiles("Kunden.ini", False)
        window.AddFilterId(11)
        window.AddFilterId(12)

        ' Both added ids reach the parameter as one comma-separated value list.
        Assert.Contains("rep_filter_id = 11, 12", Export(window))
    End Sub

    <Fact>
    Public Sub Formulas_AreTranslatedFromLngAndLanguageFile()
        WriteReport("Kunden", KundenRpt & vbLf & "formula lng_Titel ""Kunden""" & vbLf & "formula formula_Bonus {Kunden_txt.Nr} * 2" & vbLf & "formula lng_Ende ""Ende""", KundenIni)
        File.WriteAllText("rpt/Kunden.lng", "[Translate]" & vbLf & "lng_Titel=""Customers""" & vbLf & "[Formula]" & vbLf & "formula_Bonus={Kunden_txt.Nr} * 3" & vbLf)
        ' The file named after Language ("fr") overrides lng_Titel from Kunden.lng, so "Clients"
        ' wins over "Customers". The Formula section of the .lng file still applies.
        File.WriteAllText("rpt/Kunden.fr", "[Translate]" & vbLf & "lng_Titel=""Clients""" & vbLf & "lng_Ende=""Fin" & vbLf)
        Dim window = NewWindow()
        window.Language = "fr"
        window.InitFiles("Kunden.ini", False)

        Dim text = Export(window)

        Assert.Contains("lng_Titel = ""Clients""", text)
        Assert.Contains("formula_Bonus = {Kunden_txt.Nr} * 3", text)
        ' The unbalanced quote fails the formula check, so the old text stays.
        Assert.Contains("lng_Ende = ""Ende""", text)
    End Sub

    <Fact>
    Public Sub AmpersandList_IsReadFromTheSqlServer()
        ' The SQL Server stand-in (stubs/SqlServer) listens on 127.0.0.1 port 14333.
        Dim login = "Data Source=127.0.0.1,14333;User ID=sa;Password=Stand-in-1"
        ' The "N" format gives 32 hex digits without hyphens, so each run gets a fresh database
        ' whose name is a plain identifier.
        Dim database = "Crystal" & Guid.NewGuid().ToString("N")
        Using connection As New SqlConnection(login)
            connection.Open()
            For Each statement In {"CREATE DATABASE " & database, "USE " & database, "CREATE TABLE Kunden (Nr INT, Name NVARCHAR(40))",
                                   "INSERT INTO Kunden (Nr, Name) VALUES (4, 'Aus SQL')", "INSERT INTO Kunden (Nr, Name) VALUES (5, 'Nicht')"}
                Using command As New SqlCommand(statement, connection)
                    command.ExecuteNonQuery()
                End Using
            Next
        End Using
        ' "&Kunden" in the list section points to the [&Kunden] section holding connection, table
        ' and row filter. The filter Nr = 4 keeps row 5 out of the export.
        WriteReport("Kunden", "table Kunden_txt" & vbLf & "field Nr int32sfield" & vbLf & "field Name stringfield",
                    "[Kunden]" & vbLf & "&Kunden=Nr;Name" & vbLf & "[&Kunden]" & vbLf & "DATABASE=" & database & vbLf &
                    "HOST=127.0.0.1,14333" & vbLf & "USER=sa" & vbLf & "PASS=Stand-in-1" & vbLf & "TABLE=Kunden" & vbLf & "SELECT=Nr = 4")
        Dim window = NewWindow()
        window.InitFiles("Kunden.ini", False)

        Dim text = Export(window)

        Assert.Contains("4 | Aus SQL", text)
        Assert.DoesNotContain("Nicht", text)
    End Sub

    <Fact>
    Public Sub DisplayReport_OpensTheWindowAndKeepsFilterIdsOnRefresh()
        WriteReport("Kunden", KundenRpt & vbLf & "parameter rep_filter_id numberfield", KundenIni)
        Dim window = NewWindow()
        window.InitFiles("Kunden.ini", False)
        window.AddEntry("Kunden", New Dictionary(Of String, String) From {{"Nr", "3"}, {"Name", "Sichtbar"}})
        window.AddFilterId(8)
        Dim shown As String = Nothing
        Dim refreshed As String = Nothing

        Assert.True(WhileShown(AddressOf window.DisplayReport,
                               Sub(w)
                                   shown = ShownText(w)
                                   ' PerformClick re-renders synchronously, so the next line reads
                                   ' the refreshed text. The assertions below check that the
                                   ' filter id survives the refresh.
                                   Viewer(w).Controls.OfType(Of ToolStrip)().Single().Items("RefreshButton").PerformClick()
                                   refreshed = ShownText(w)
                               End Sub))

        Assert.Contains("3 | Sichtbar |", shown)
        Assert.Contains("rep_filter_id = 8", shown)
        Assert.Contains("rep_filter_id = 8", refreshed)
    End Sub
End Class
