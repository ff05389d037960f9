Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports ClassLibrary
Imports NLog

''' <summary>
''' Exports the till's dat files, of the current shift or of archive days, to SQL Server or as a
''' GDPdU tax-audit export. DoExport runs on the BackgroundWorker thread of the main window.
''' </summary>
Public Class DoExportClass
    ''' <summary>
    ''' Each progress message is raised here after AusgabeDebug has logged it. Handlers run on the
    ''' thread that called DoExport, which is the worker thread and not the window's.
    ''' </summary>
    Public Shared Event DoAusgabeDebug(ByVal str As String)
    ''' <summary>
    ''' DoExport reads this once, after ReadTables: True sends the tables to WriteGdpdu, False to
    ''' WriteSqlServer. Being Shared, it must be set before the run starts.
    ''' </summary>
    Public Shared IsGdpdu As Boolean = False
    ''' <summary>
    ''' A relative path is resolved against the working folder. WriteGdpdu creates the folder if it
    ''' is missing.
    ''' </summary>
    Public Shared GdpduExportPath As String = "gdpdu"
    ''' <summary>
    ''' This text and the three below are written as given into index.xml: the Media name, and the
    ''' Name, Location and Comment of the DataSupplier. Empty texts give empty elements.
    ''' </summary>
    Public Shared GdpduTextMedia As String = ""
    Public Shared GdpduTextName As String = ""
    Public Shared GdpduTextLocation As String = ""
    Public Shared GdpduTextComment As String = ""

    ''' <summary>
    ''' A field is turned into a number only when its key, lower-cased, equals this and its value
    ''' parses as an invariant number. The row then holds it under this lower-case key as a Double.
    ''' WriteGdpdu marks only a column of exactly this name as numeric.
    ''' </summary>
    Private Const PriceColumn As String = "price"
    ''' <summary>
    ''' Only rows of archive days get this column, holding the day text. Rows of the current shift
    ''' lack it.
    ''' </summary>
    Private Const DateColumn As String = "date"

    ''' <summary>
    ''' One table of the export: its columns in the order they were first seen, and its rows.
    ''' </summary>
    Private Class ExportTable
        ''' <summary>
        ''' This is the union of the keys of all rows from all sources, compared with case, so
        ''' "Name" and "name" would be two columns.
        ''' </summary>
        Public Columns As New List(Of String)
        ''' <summary>
        ''' A row holds only the keys its entry had plus the added ones. A column the row lacks is
        ''' absent, not Nothing, which is why the writers check ContainsKey.
        ''' </summary>
        Public Rows As New List(Of Dictionary(Of String, Object))
        ''' <summary>
        ''' These are the distinct date texts of the sources that gave this table a file, with ""
        ''' for the current shift. WriteSqlServer deletes earlier rows day by day from this list.
        ''' </summary>
        Public Dates As New List(Of String)
    End Class

    Private Shared Sub AusgabeDebug(ByVal str As String)
        LogManager.GetCurrentClassLogger.Info(str)
        RaiseEvent DoAusgabeDebug(str)
    End Sub

    ''' <summary>
    ''' From and To empty export the current shift (usr/data), otherwise every archive day
    ''' usr/archive/yyyyMMdd from From to To (dd.MM.yyyy). Errors are logged and end the run.
    ''' </summary>
    Public Shared Sub DoExport(ByVal From As String, ByVal [To] As String, ByVal Path As String, ByVal Mandant As Integer, ByVal Outlet As Integer, ByVal AutoStart As Boolean, ByVal SystemCurrency As String, ByVal KeepColumns As Boolean, ByVal CurrencyFaktor As Double)
        AusgabeDebug("Export gestartet: von=" & From & " bis=" & [To] & " pfad=" & Path & " mandant=" & Mandant & " outlet=" & Outlet & " währung=" & SystemCurrency & " modus=" & If(IsGdpdu, "gdpdu", "sql"))
        Try
            Dim Tables As SortedDictionary(Of String, ExportTable) = ReadTables(From, [To], Path, Mandant, Outlet, SystemCurrency, CurrencyFaktor)
            ' No dat file was found in any source, or From lies after To. Nothing is written, and
            ' no message box appears even when AutoStart is False.
            If Tables.Count = 0 Then
                AusgabeDebug("Keine Daten zum Exportieren in " & Path)
                Return
            End If
            Dim RowCount As Integer
            If IsGdpdu Then
                RowCount = WriteGdpdu(Tables)
            Else
                RowCount = WriteSqlServer(Tables, KeepColumns)
            End If
            AusgabeDebug("Export beendet: " & RowCount & " Zeilen geschrieben")
            ' The message box blocks the worker thread until it is closed, so the run ends only
            ' after the user confirms.
            If Not AutoStart Then MsgBox("Export beendet: " & RowCount & " Zeilen geschrieben")
        Catch ex As Exception
            ' Any failure ends the run here, whether from the ini file, SQL Server or file
            ' writing. Tables written before the failure stay, since no transaction spans the run.
            LogManager.GetCurrentClassLogger.ErrorException("Export fehlgeschlagen", ex)
            AusgabeDebug("Export fehlgeschlagen: " & ex.Message)
        End Try
    End Sub

    Private Shared Function ReadTables(ByVal From As String, ByVal [To] As String, ByVal Path As String, ByVal Mandant As Integer, ByVal Outlet As Integer, ByVal SystemCurrency As String, ByVal CurrencyFaktor As Double) As SortedDictionary(Of String, ExportTable)
        Dim Tables As New SortedDictionary(Of String, ExportTable)
        ' Each source folder with its date text, empty for the current shift.
        Dim Sources As New List(Of KeyValuePair(Of String, String))
        ' Only both texts empty select the current shift. Otherwise both are parsed as dates.
        If From = "" AndAlso [To] = "" Then
            Sources.Add(New KeyValuePair(Of String, String)(TFile.BuildCompleteFileName(Path, "usr/data"), ""))
        Else
            ' Time parts are dropped, so the loop visits whole days. If From lies after To, the
            ' loop body never runs, no source is added and DoExport reports no data.
            Dim Day As Date = TConvertClass.StringToDate(From).Date
            Dim LastDay As Date = TConvertClass.StringToDate([To]).Date
            While Day <= LastDay
                ' Each archive folder is named by the day's year, month and day digits without
                ' separators.
                Dim Folder As String = TFile.BuildCompleteFileName(Path, "usr/archive/" & Day.ToString("yyyyMMdd"))
                If Directory.Exists(Folder) Then
                    Sources.Add(New KeyValuePair(Of String, String)(Folder, TConvertClass.DateToStr(Day)))
                Else
                    ' A missing day is only logged. The other days of the range are still
                    ' exported.
                    AusgabeDebug("Kein Archiv für den " & TConvertClass.DateToStr(Day) & " in " & Folder)
                End If
                Day = Day.AddDays(1)
            End While
        End If

        ' A single TDatFile is reused for every file. This relies on Load replacing the content it
        ' held before.
        Dim Dat As New TDatFile
        For Each Source In Sources
            Dim Files As String() = TFile.GetDirectoryContent(Source.Key, "*.dat")
            ' A folder that yields no list is skipped like an empty one.
            If Files Is Nothing Then Continue For
            ' Sorting makes the order of files, and so of rows and of first-seen columns,
            ' independent of the order the folder listing returns.
            Array.Sort(Files)
            For Each FileName As String In Files
                ' The table name is the lower-cased file name, so the same file name in different
                ' case or on different days feeds one table.
                Dim TableName As String = IO.Path.GetFileNameWithoutExtension(FileName).ToLower
                If Not Tables.ContainsKey(TableName) Then Tables(TableName) = New ExportTable
                Dim Table As ExportTable = Tables(TableName)
                If Not Table.Dates.Contains(Source.Value) Then Table.Dates.Add(Source.Value)
                Dat.Load(FileName)
                For Each Entry As Dictionary(Of String, String) In Dat.GetDatContent.Values
                    Dim Row As New Dictionary(Of String, Object)
                    For Each Field In Entry
                        Dim Amount As Double
                        ' For example, "12.50" with CurrencyFaktor 1 gives 12.5, and "1250" with
                        ' 100 gives 12.5 as well. Math.Round rounds halves to even, so 0.125 gives
                        ' 0.12. A factor of 0 yields an infinite or NaN Double, not an exception.
                        ' A price that does not parse stays text under its own key and gets no
                        ' currency column.
                        If Field.Key.ToLower = PriceColumn AndAlso Double.TryParse(Field.Value, NumberStyles.Float, CultureInfo.InvariantCulture, Amount) Then
                            Row(PriceColumn) = Math.Round(Amount / CurrencyFaktor, 2)
                            ' Entries are visited in file order, so a currency field after the
                            ' price in the same line overwrites this with the file's value.
                            Row("currency") = SystemCurrency
                        Else
                            Row(Field.Key) = Field.Value
                        End If
                    Next
                    ' These are stored as Integer and overwrite any field of the same key from the
                    ' file. The date below does the same for archive days.
                    Row("mandant") = Mandant
                    Row("outlet") = Outlet
                    If Source.Value <> "" Then Row(DateColumn) = Source.Value
                    ' Columns are registered only after the row is complete, so the added keys
                    ' appear after the file's own fields of the first row that has them.
                    For Each Column As String In Row.Keys
                        If Not Table.Columns.Contains(Column) Then Table.Columns.Add(Column)
                    Next
                    Table.Rows.Add(Row)
                Next
            Next
        Next
        Return Tables
    End Function

    ''' <summary>
    ''' Prices with two decimals, in the given culture; other values as they are.
    ''' </summary>
    Private Shared Function FormatValue(ByVal Column As String, ByVal Value As Object, ByVal Culture As CultureInfo) As String
        ' A column the row lacks arrives as Nothing and becomes an empty CSV field.
        If Value Is Nothing Then Return ""
        ' Only a converted price gets two decimals: 12.5 gives "12,50" in de-DE and "12.50" in the
        ' invariant culture.
        If Column = PriceColumn AndAlso TypeOf Value Is Double Then Return CDbl(Value).ToString("0.00", Culture)
        Return Convert.ToString(Value, Culture)
    End Function

    Private Shared Function NewCommand(ByVal Connection As SqlConnection, ByVal Sql As String, ByVal ParamArray Values() As Object) As SqlCommand
        Dim Command As New SqlCommand(Sql, Connection)
        For i As Integer = 0 To Values.Length - 1
            Command.Parameters.AddWithValue("@p" & i, If(Values(i), DBNull.Value))
        Next
        Return Command
    End Function

    ''' <summary>
    ''' Server settings come from etc/sqlexport.ini, section [sqlserver]. The database is created
    ''' when missing; tables and columns are made as the rows need them.
    ''' </summary>
    Private Shared Function WriteSqlServer(ByVal Tables As SortedDictionary(Of String, ExportTable), ByVal KeepColumns As Boolean) As Integer
        Dim Ini As New TIniFile
        Ini.Load("sqlexport")
        Dim Server As String = Ini.GetString("sqlserver", "server")
        Dim DataBaseName As String = Ini.GetString("sqlserver", "database")
        Dim User As String = Ini.GetString("sqlserver", "user")
        Dim Password As String = Ini.GetString("sqlserver", "password")
        If Server = "" OrElse DataBaseName = "" Then Throw New ApplicationException("etc/sqlexport.ini nennt in [sqlserver] keinen server oder keine database")

        Dim Creator As New TDatabase
        ' CreateDatabase is asked for Windows authentication when no user is set. Its connection
        ' is closed before the real one opens.
        Creator.CreateDatabase(DataBaseName, Server, User <> "", User, Password)
        Creator.CloseDatabase()

        Dim Builder As New SqlConnectionStringBuilder
        Builder.DataSource = Server
        Builder.InitialCatalog = DataBaseName
        ' An empty user means Windows authentication. The empty UserID and Password are still set.
        Builder.IntegratedSecurity = (User = "")
        Builder.UserID = User
        Builder.Password = Password
        Dim RowCount As Integer = 0
        Using Connection As New SqlConnection(Builder.ConnectionString)
            Connection.Open()
            For Each TableEntry In Tables
                Dim TableName As String = TableEntry.Key
                Dim Table As ExportTable = TableEntry.Value
                Dim Existing As New List(Of String)
                ' The table name is matched in every schema. Column names are lower-cased so that
                ' all later checks ignore case.
                Using Reader As SqlDataReader = NewCommand(Connection, "SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME=@p0", TableName).ExecuteReader
                    While Reader.Read
                        Existing.Add(Reader.GetString(0).ToLower)
                    End While
                End Using
                ' A new table gets every column as NVARCHAR(4000), so all values are stored as
                ' text.
                If Existing.Count = 0 Then
                    NewCommand(Connection, "CREATE TABLE " & TDatabase.QuoteName(TableName) & " (" & String.Join(", ", Table.Columns.Select(Function(c) TDatabase.QuoteName(c) & " NVARCHAR(4000)")) & ")").ExecuteNonQuery()
                    Existing.AddRange(Table.Columns.Select(Function(c) c.ToLower))
                ElseIf Not KeepColumns Then
                    For Each Column As String In Table.Columns
                        If Not Existing.Contains(Column.ToLower) Then
                            NewCommand(Connection, "ALTER TABLE " & TDatabase.QuoteName(TableName) & " ADD " & TDatabase.QuoteName(Column) & " NVARCHAR(4000)").ExecuteNonQuery()
                            Existing.Add(Column.ToLower)
                        End If
                    Next
                End If
                ' Only columns the table now has are inserted, kept in first-seen order.
                Dim Columns As List(Of String) = Table.Columns.Where(Function(c) Existing.Contains(c.ToLower)).ToList

                ' A run replaces the rows of an earlier run for the same mandant, outlet and day.
                Dim First As Dictionary(Of String, Object) = Table.Rows(0)
                ' Deleting uses the first row's mandant and outlet, which are the same in all rows
                ' of a run, sent as text to match the NVARCHAR columns. Without a date column,
                ' every row of that mandant and outlet is removed, whatever the day.
                If Existing.Contains("mandant") AndAlso Existing.Contains("outlet") Then
                    Dim Delete As String = "DELETE FROM " & TDatabase.QuoteName(TableName) & " WHERE [mandant]=@p0 AND [outlet]=@p1"
                    If Not Existing.Contains(DateColumn) Then
                        NewCommand(Connection, Delete, CStr(First("mandant")), CStr(First("outlet"))).ExecuteNonQuery()
                    Else
                        For Each Day As String In Table.Dates
                            ' Current-shift rows carry no date, so they were stored as NULL. They
                            ' are replaced by deleting the NULL rows.
                            If Day = "" Then
                                NewCommand(Connection, Delete & " AND [date] IS NULL", CStr(First("mandant")), CStr(First("outlet"))).ExecuteNonQuery()
                            Else
                                NewCommand(Connection, Delete & " AND [date]=@p2", CStr(First("mandant")), CStr(First("outlet")), Day).ExecuteNonQuery()
                            End If
                        Next
                    End If
                End If

                ' One INSERT per row, naming only the columns the row has. The others stay NULL.
                For Each Row As Dictionary(Of String, Object) In Table.Rows
                    Dim RowColumns As List(Of String) = Columns.Where(Function(c) Row.ContainsKey(c)).ToList
                    Dim Insert As String = "INSERT INTO " & TDatabase.QuoteName(TableName) & " (" & String.Join(",", RowColumns.Select(AddressOf TDatabase.QuoteName)) & ") VALUES (" & String.Join(",", RowColumns.Select(Function(c, i) "@p" & i)) & ")"
                    ' Values go in as invariant text, so prices are stored with a point, such as
                    ' "12.50".
                    NewCommand(Connection, Insert, RowColumns.Select(Function(c) CObj(FormatValue(c, Row(c), CultureInfo.InvariantCulture))).ToArray).ExecuteNonQuery()
                Next
                RowCount += Table.Rows.Count
                AusgabeDebug("Tabelle " & TableName & ": " & Table.Rows.Count & " Zeilen")
            Next
        End Using
        Return RowCount
    End Function

    ''' <summary>
    ''' Writes each table as table.csv into GdpduExportPath and describes them in index.xml.
    ''' </summary>
    Private Shared Function WriteGdpdu(ByVal Tables As SortedDictionary(Of String, ExportTable)) As Integer
        ' With the German culture, prices are written with a comma, matching the DecimalSymbol
        ' declared in index.xml.
        Dim German As CultureInfo = CultureInfo.GetCultureInfo("de-DE")
        Directory.CreateDirectory(GdpduExportPath)
        Dim RowCount As Integer = 0
        Dim Settings As New XmlWriterSettings
        Settings.Indent = True
        ' An earlier index.xml and the CSV files of the tables in this run are overwritten. CSV
        ' files of other tables stay in the folder.
        Using Index As XmlWriter = XmlWriter.Create(Path.Combine(GdpduExportPath, "index.xml"), Settings)
            Index.WriteStartDocument()
            ' This only names the DTD file in the DOCTYPE; no DTD file is written into the folder.
            Index.WriteDocType("DataSet", Nothing, "gdpdu-01-08-2002.dtd", Nothing)
            Index.WriteStartElement("DataSet")
            Index.WriteElementString("Version", "1.0")
            Index.WriteStartElement("DataSupplier")
            Index.WriteElementString("Name", GdpduTextName)
            Index.WriteElementString("Location", GdpduTextLocation)
            Index.WriteElementString("Comment", GdpduTextComment)
            Index.WriteEndElement()
            Index.WriteStartElement("Media")
            Index.WriteElementString("Name", GdpduTextMedia)
            For Each TableEntry In Tables
                Dim Table As ExportTable = TableEntry.Value
                Dim FileName As String = TableEntry.Key & ".csv"
                ' The files are UTF-8 without a byte order mark, as the UTF8 element in index.xml
                ' declares.
                Using Csv As New StreamWriter(Path.Combine(GdpduExportPath, FileName), False, New UTF8Encoding(False))
                    For Each Row As Dictionary(Of String, Object) In Table.Rows
                        ' There is no header line. Field order is Table.Columns, the same order
                        ' the VariableColumn elements list below.
                        Csv.WriteLine(String.Join(";", Table.Columns.Select(Function(c) FormatValue(c, If(Row.ContainsKey(c), Row(c), Nothing), German))))
                    Next
                End Using
                Index.WriteStartElement("Table")
                Index.WriteElementString("URL", FileName)
                Index.WriteElementString("Name", TableEntry.Key)
                ' UTF8 and, further down, AlphaNumeric are flags given by empty elements.
                Index.WriteElementString("UTF8", "")
                Index.WriteElementString("DecimalSymbol", ",")
                Index.WriteElementString("DigitGroupingSymbol", ".")
                Index.WriteStartElement("VariableLength")
                Index.WriteElementString("ColumnDelimiter", ";")
                For Each Column As String In Table.Columns
                    Index.WriteStartElement("VariableColumn")
                    Index.WriteElementString("Name", Column)
                    ' Only the exact lower-case "price" is declared numeric with two decimals.
                    ' Every other column, mandant and outlet included, is declared alphanumeric.
                    If Column = PriceColumn Then
                        Index.WriteStartElement("Numeric")
                        Index.WriteElementString("Accuracy", "2")
                        Index.WriteEndElement()
                    Else
                        Index.WriteElementString("AlphaNumeric", "")
                    End If
                    Index.WriteEndElement()
                Next
                ' These close VariableLength and then Table.
                Index.WriteEndElement()
                Index.WriteEndElement()
                RowCount += Table.Rows.Count
                AusgabeDebug("Tabelle " & TableEntry.Key & ": " & Table.Rows.Count & " Zeilen nach " & FileName)
            Next
            ' These close Media and then DataSet.
            Index.WriteEndElement()
            Index.WriteEndElement()
            Index.WriteEndDocument()
        End Using
        Return RowCount
    End Function

    ''' <summary>
    ''' Created by the main window; all members are Shared.
    ''' </summary>
    Public Sub New()
    End Sub
End Class
