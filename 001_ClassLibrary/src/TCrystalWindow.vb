' Loads a Crystal Reports layout, mirrors every table of the report and its subreports as a typed
' DataTable in one in-memory DataSet, fills those tables and then shows the report in a modal
' viewer, prints it or exports it to a file. InitFiles reads an ini file whose [Settings] report
' key names the layout and whose section of the same name lists the semicolon-separated columns of
' each data list; it also collects PARAM_n sections as parameter groups and can open one text file
' per list. AddEntry then feeds records into both the DataSet and those files until CloseFiles,
' while ShowMaintanceDataReport is a second entry path that writes the list files from .dat files
' and displays at once. DisplayReport, PrintReport and ExportReport all go through InReport, which
' binds the collected data to the report tables, swaps translated formula texts in and applies
' parameter values and filter ids, so setters, filter ids and CrystalParameterGroupId must be set
' before those calls.
Imports System.Windows.Forms
Imports CrystalDecisions.Windows.Forms
Imports NLog
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.IO
Imports System.Text

Public Class TCrystalWindow
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Ini loaded by InitFiles or ShowMaintanceDataReport; VerarbDatabaseTable later reads the
    ''' connection settings of each &amp; list from this same instance, so it must stay loaded until
    ''' then.
    ''' </summary>
    Private IniFile As TIniFile

    Private m_DataPath As String = ""
    Private m_Rpt_Path As String = ""
    Private m_Rpt_Name As String = ""
    ''' <summary>
    ''' Folder of the list text files: InitFiles and ShowMaintanceDataReport write &lt;list&gt;.txt
    ''' there, and MapDataBase reads report tables that are not ini lists from it.
    ''' </summary>
    Private m_Var_Path As String = ""
    ''' <summary>
    ''' Full ini path; TranslateFormulaAndLng derives the .lng and language file names from it by
    ''' replacing .ini.
    ''' </summary>
    Private m_Ini_Name As String = ""
    Private m_lng As String = ""
    Private m_StdDataPath As String = "usr/data/"
    Private m_StdExtension As String = ".dat"
    Private m_RptExtension As String = ".rpt"
    Private m_TxtExtension As String = ".txt"
    ''' <summary>
    ''' When True and no server change is requested, InReport binds no data and leaves the report's
    ''' tables bound as the layout defines them.
    ''' </summary>
    Private m_DirectDatabase As Boolean = False

    ''' <summary>
    ''' Parameter groups keyed by the number n of each PARAM_n ini section, each mapping a parameter
    ''' name to its text value; created lazily by GlobParamDict.
    ''' </summary>
    Private m_paramDict As Dictionary(Of Integer, Dictionary(Of String, String)) = Nothing
    Public Property GlobParamDict() As Dictionary(Of Integer, Dictionary(Of String, String))
        Get
            If m_paramDict Is Nothing Then m_paramDict = New Dictionary(Of Integer, Dictionary(Of String, String))
            Return m_paramDict
        End Get
        Set(value As Dictionary(Of Integer, Dictionary(Of String, String)))
            m_paramDict = value
        End Set
    End Property

    ''' <summary>
    ''' Reading a group that does not exist adds an empty one, so the getter never returns Nothing;
    ''' FillParamaterFields reading group 0 of an ini without PARAM_0 leaves an empty group 0
    ''' behind.
    ''' </summary>
    Default Public Property ParamDict(ByVal GroupId As Integer) As Dictionary(Of String, String)
        Get
            If GlobParamDict.ContainsKey(GroupId) = False Then
                GlobParamDict.Add(GroupId, New Dictionary(Of String, String))
            End If
            Return GlobParamDict(GroupId)
        End Get
        Set(ByVal value As Dictionary(Of String, String))
            GlobParamDict(GroupId) = value
        End Set
    End Property


    ''' <summary>
    ''' Replaced by a fresh document on every load attempt in ReadTabellen, so references to an
    ''' earlier instance go stale after a reload.
    ''' </summary>
    Friend RepDoc As New ReportDocument()
    ''' <summary>
    ''' Selects which PARAM_n group FillParamaterFields applies; it stays 0 unless the caller sets
    ''' it, so PARAM_0 is used by default.
    ''' </summary>
    Public CrystalParameterGroupId As Integer


    ''' <summary>
    ''' Column kinds used by AddEntry to convert incoming text: Number goes to Int32 columns,
    ''' RealZahl to Decimal, ZeichenKette to String, Datum to DateTime and Bool to Boolean, as
    ''' assigned in CheckTabellen.
    ''' </summary>
    Public Enum Datentypen
        Number
        RealZahl
        ZeichenKette
        Datum
        Bool
    End Enum

    ''' <summary>
    ''' Report table name to column name to kind, filled by CheckTabellen; AddEntry only converts
    ''' columns present here.
    ''' </summary>
    Private ReportTabellen As New Dictionary(Of String, Dictionary(Of String, Datentypen))
    ''' <summary>
    ''' One DataTable per report table name, shared by the main report and its subreports; a list
    ''' named X lives in the table X_txt.
    ''' </summary>
    Private DatenBank As New DataSet
    ''' <summary>
    ''' List name to its open text file; created anew by InitFiles and only filled when
    ''' CreateVarReportsFiles is True.
    ''' </summary>
    Private Files As Dictionary(Of String, TFile)
    ''' <summary>
    ''' List name to its semicolon-separated column list, taken from the ini section named like the
    ''' report; keys starting with &amp; mark lists filled from a database query.
    ''' </summary>
    Private ExportTabellen As Dictionary(Of String, String)
    Private m_DatenbankConnection As Data.Common.DbConnection = Nothing
    Private VarExportDatei As TFile = Nothing
    ''' <summary>
    ''' Settings read by InReport and MapDataBase; when DoChange is True every report table is
    ''' logged on to the given SQL Server instead of receiving DataSet data, and formula translation
    ''' is skipped.
    ''' </summary>
    Public ChangeSqlServer As New ChangeSqlServerClass
    ''' <summary>
    ''' Ids applied as discrete values to rep_filter_id parameters, both when the report is prepared
    ''' and when the viewer refreshes.
    ''' </summary>
    Private m_Filter_Ids As New List(Of Long)


    Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungsvorgänge nach dem InitializeComponent()-Aufruf hinzu.

    End Sub
    Property DirectDataBaseReport() As Boolean
        Get
            Return m_DirectDatabase
        End Get
        Set(ByVal Value As Boolean)
            m_DirectDatabase = Value
        End Set
    End Property

    ''' <summary>
    ''' Root folder of the .dat files read by ShowMaintanceDataReport; IsStammdaten appends
    ''' usr/data/ to it.
    ''' </summary>
    Property DataPath() As String
        Get
            Return m_DataPath
        End Get
        Set(ByVal Value As String)
            m_DataPath = Value
        End Set
    End Property

    ' Kompletten pfad zu der Var-Datei, angeben
    Property OdbcPath() As String
        Get
            ' Used as a folder rather than one file: MapDataBase combines it with <table>.txt for
            ' each report table fed from a text file.
            Return m_Var_Path
        End Get
        Set(ByVal Value As String)
            m_Var_Path = Value
        End Set
    End Property


    ''' <summary>
    ''' Folder of the .rpt layout and, in InitFiles, of the ini file as well.
    ''' </summary>
    Property RptPath() As String
        Get
            Return m_Rpt_Path
        End Get
        Set(ByVal Value As String)
            m_Rpt_Path = Value
        End Set
    End Property

    ' Name des Reports, einschliesslich der Extension .rpt
    Property RptName() As String
        Get
            ' InitFiles and ShowMaintanceDataReport overwrite it with the full layout path, so a
            ' value set beforehand is replaced.
            Return m_Rpt_Name
        End Get
        Set(ByVal Value As String)
            m_Rpt_Name = Value
        End Set
    End Property

    ' Sprache die verwendet werden soll (kurzform wie "de","FR", "en")
    Property Language() As String
        Get
            ' Only used as the file extension of the per-language translation file in
            ' TranslateFormulaAndLng.
            Return m_lng
        End Get
        Set(ByVal Value As String)
            m_lng = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds one empty DataTable per report table whose column types follow the Crystal field
    ''' types, and records the same kinds in ReportTabellen; tables already in DatenBank are left
    ''' untouched.
    ''' </summary>
    Private Sub CheckTabellen(ByVal Report As ReportDocument)

        Try
            Dim FeldName, FeldTyp As String
            Dim Typ As Datentypen
            Dim neuFeld As System.Data.DataColumn
            For Each tabelle As CrystalDecisions.CrystalReports.Engine.Table In Report.Database.Tables

                Dim TableName As String = tabelle.Name
                ' A table seen in the main report is not rebuilt for a subreport with the same
                ' table name, so both share one DataTable and its rows.
                If DatenBank.Tables.Contains(TableName) = False Then
                    If Me.ReportTabellen.ContainsKey(TableName) = False Then

                        Me.ReportTabellen.Add(TableName, New Dictionary(Of String, Datentypen))
                    End If

                    Dim newTbl As New DataTable(TableName)

                    For Each feld As CrystalDecisions.CrystalReports.Engine.FieldDefinition In tabelle.Fields

                        FeldName = feld.Name
                        ' The enum name of the field's value type, compared in lower case, so
                        ' NumberField matches "numberfield".
                        FeldTyp = feld.ValueType.ToString()
                        neuFeld = Nothing
                        ' Crystal number fields map to Decimal columns (kind RealZahl) and Int32s
                        ' fields to Int32 (kind Number); string and memo fields both map to
                        ' String.
                        Select Case FeldTyp.ToLower
                            Case "booleanfield"
                                Typ = Datentypen.Bool
                                neuFeld = New System.Data.DataColumn(FeldName, System.Type.GetType("System.Boolean"))
                            Case "numberfield"
                                Typ = Datentypen.RealZahl
                                neuFeld = New System.Data.DataColumn(FeldName, System.Type.GetType("System.Decimal"))
                            Case "int32sfield"
                                Typ = Datentypen.Number
                                neuFeld = New System.Data.DataColumn(FeldName, System.Type.GetType("System.Int32"))
                            Case "datetimefield"
                                Typ = Datentypen.Datum
                                neuFeld = New System.Data.DataColumn(FeldName, System.Type.GetType("System.DateTime"))
                            Case "stringfield"
                                Typ = Datentypen.ZeichenKette
                                neuFeld = New System.Data.DataColumn(FeldName, System.Type.GetType("System.String"))
                            Case "persistentmemofield"
                                Typ = Datentypen.ZeichenKette
                                neuFeld = New System.Data.DataColumn(FeldName, System.Type.GetType("System.String"))
                            ' Fields of any other type are logged and get no column, so neither
                            ' the DataTable nor ReportTabellen knows them and their values are not
                            ' passed on.
                            Case Else
                                LogManager.GetCurrentClassLogger.Error("Unbekannter Feldtyp:" & FeldTyp.ToLower)

                        End Select
                        If neuFeld Is Nothing = False Then
                            ' A repeated field name keeps the first column only.
                            If newTbl.Columns.Contains(FeldName) = False Then
                                newTbl.Columns.Add(neuFeld)

                                If Me.ReportTabellen(TableName).ContainsKey(FeldName) = False Then
                                    Me.ReportTabellen(TableName).Add(FeldName, Typ)
                                End If
                            End If
                        End If
                    Next
                    ' The table is only added after all its fields are processed; an exception
                    ' midway leaves it out of DatenBank, and the catch below only logs.
                    DatenBank.Tables.Add(newTbl)
                End If
            Next
        Catch ex As Exception
            LogManager.GetCurrentClassLogger.ErrorException("CheckTabellen", ex)

        End Try
    End Sub

    ' Feststellen welche Daten übergeben werden sollen.
    Private Sub ReadTabellen()
        ' Zunächst einmal alles löschen.
        DatenBank.Clear()

        ' The load is tried up to six times (Versuche 0 to 5), with a one second pause after each
        ' failure, so a locked file can delay this by about six seconds.
        Dim Versuche = 0
        Dim geladen = False
        ' DatenBank.Clear above removes rows only, so tables built for a previously loaded report
        ' stay in the DataSet with their old columns and CheckTabellen will not rebuild them.
        ' RptName must already hold the full layout path.
        If TFile.Exists(RptName) Then
            Do
                Try
                    ' A fresh document is created for each attempt so that a failed Load never
                    ' leaves a half-loaded document behind; the previous one is closed first.
                    RepDoc.Close()
                    RepDoc = New CrystalDecisions.CrystalReports.Engine.ReportDocument

                    RepDoc.Load(RptName)
                    geladen = True
                Catch ex As Exception
                    ' Fehler 
                    LogManager.GetCurrentClassLogger.ErrorException("Error Loading " & RptName & "Error: " & ex.Message, ex)
                    System.Threading.Thread.Sleep(1000)
                    Versuche += 1
                End Try
            Loop Until geladen Or Versuche > 5

            ' Runs even when every load attempt failed; CheckTabellen then works on the fresh
            ' unloaded document, and any exception it raises is logged inside it.
            CheckTabellen(RepDoc)

            For Each sreport As CrystalDecisions.CrystalReports.Engine.ReportDocument In RepDoc.Subreports
                CheckTabellen(sreport)
            Next
        Else
            LogManager.GetCurrentClassLogger.Error("Error " & RptName & " does not exist")
        End If

    End Sub

    Property DatenbankConnection() As Data.Common.DbConnection
        Get
            Return m_DatenbankConnection
        End Get
        Set(ByVal Value As Data.Common.DbConnection)
            Me.m_DatenbankConnection = Value
        End Set
    End Property
    ''' <summary>
    ''' Fills the X_txt table of a database list from the ini section named like the list key
    ''' itself; key &amp;Orders reads DATABASE, HOST, USER, PASS, TABLE and SELECT from
    ''' [&amp;Orders] and writes into Orders_txt.
    ''' </summary>
    Private Sub VerarbDatabaseTable(Name As String)
        Dim DataTable As DataTable = Nothing
        Dim mineDatabase As New TDatabase
        Dim textListName As String = Name.Replace("&", "")
        Dim odbcName As String = IniFile.GetString(Name, "DATABASE", "")
        Dim host As String = IniFile.GetString(Name, "HOST", "")
        ' User und Password für Zugang zu dere Dtaenbank
        Dim user As String = IniFile.GetString(Name, "USER", "")
        Dim pass As String = IniFile.GetString(Name, "PASS", "")
        ' Table für select 
        Dim table As String = IniFile.GetString(Name, "TABLE", "")
        ' Welche Daten sollen selectiert werden (wie in select nach WHERE)
        Dim SelectString As String = IniFile.GetString(Name, "SELECT", "")
        ' If the connection cannot be opened, nothing is added here and the list stays empty.
        If mineDatabase.OpenDataBase(odbcName, host, True, user, pass) = True Then 'direct sql-connection
            ' SELECT must hold a complete condition because " where " is always appended; TABLE
            ' Orders with SELECT Nr > 5 gives Select * from Orders where Nr > 5.
            Dim StrSQL = "Select * from " & table & " where " & SelectString
            LogManager.GetCurrentClassLogger.Info("SelectString: " & StrSQL)
            mineDatabase.ReadDataTable(StrSQL, DataTable, True)

            ' Rows are only copied when the report actually has the X_txt table.
            If DatenBank.Tables.Contains(textListName & "_txt") Then
                For Each dbRow As DataRow In DataTable.Rows
                    ' Each report column is read from the query row by its caption, which for a
                    ' column built in CheckTabellen equals its name; a query without that column
                    ' or a value the typed column cannot take throws, and the catch logs it and
                    ' drops just that row.
                    Try
                        Dim row = DatenBank.Tables(textListName & "_txt").NewRow()
                        For Each col As DataColumn In DatenBank.Tables(textListName & "_txt").Columns
                            row.Item(col.Caption) = dbRow.Item(col.Caption)
                        Next
                        DatenBank.Tables(textListName & "_txt").Rows.Add(row)
                    Catch ex As Exception
                        LogManager.GetCurrentClassLogger.ErrorException(ex.Message, ex)
                    End Try
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles every list key starting with &amp;; must run after ExportTabellen is set and after
    ''' ReadTabellen has built the target tables.
    ''' </summary>
    Private Sub CheckDatabaseTables()
        For Each key In ExportTabellen.Keys
            If key.StartsWith("&") Then
                VerarbDatabaseTable(key)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Prepares a report from an ini file under RptPath and returns True only when the [Settings]
    ''' report key names a layout that exists; an empty key returns False without a log entry. It
    ''' must be called before AddEntry and CloseFiles, which rely on ExportTabellen and Files.
    ''' </summary>
    Public Function InitFiles(ByVal IniName As String, CreateVarReportsFiles As Boolean) As Boolean
        Dim ok As Boolean = False
        Dim Dateiname As String
        Dim Tabelle As String
        Dim frm As System.Text.Encoding = Nothing
        Dim sreport As String

        Dim ListenName As String
        Dim ind As Integer
        m_Ini_Name = TFile.BuildCompleteFileName(RptPath, IniName)
        IniFile = New TIniFile
        IniFile.Load(m_Ini_Name, True)

        ' Each PARAM_n section becomes parameter group n, read again by
        ' ExtractParameterFieldsFromIni under the name PARAM_ plus that number.
        For Each ListenName In IniFile.GetSections()
            If ListenName.ToUpper.StartsWith("PARAM_") Then
                ' Mid from position 7 takes the text after PARAM_, so PARAM_3 yields group 3.
                ind = TConvertClass.ToInt(Mid(ListenName.ToUpper, 7), 0)
                ExtractParameterFieldsFromIni(IniFile, ind)
            End If
        Next

        ' The report key holds the bare layout name; it also names the section that lists the data
        ' lists.
        sreport = IniFile.GetString("Settings", "report", "")
        Files = New Dictionary(Of String, TFile)

        If sreport <> "" Then
            RptName = TFile.BuildCompleteFileName(RptPath, sreport & ".rpt")

            If TFile.Exists(RptName) Then
                ' danach setzen wir den report
                ReadTabellen()
                ' namen der Datei feststellen
                ExportTabellen = IniFile.GetSectionLines(sreport)
                CheckDatabaseTables()
                ' One text file per list, & lists included, is created as <list>.txt in the
                ' OdbcPath folder and begins with the list's column line, the header GetDataTable
                ' expects.
                If CreateVarReportsFiles Then
                    For Each Tabelle In ExportTabellen.Keys
                        Dateiname = TFile.BuildCompleteFileName(m_Var_Path, Tabelle & m_TxtExtension)
                        VarExportDatei = New TFile("", TFile.FileOpenMode.Read, TFile.FileType.Binary, Nothing)
                        VarExportDatei.Open(Dateiname, TFile.FileOpenMode.Create, TFile.FileType.Text, frm)
                        Files.Add(Tabelle, VarExportDatei)
                        Files(Tabelle).WriteLine(ExportTabellen(Tabelle))
                    Next
                End If
                ok = True
            Else
                LogManager.GetCurrentClassLogger.Error("Error in InitFiles. The Rpt-File: " & RptName & " does not exists")

            End If
        End If
        Return ok

    End Function
    ''' <summary>
    ''' Adds one record to list Liste: each listed column's value is converted into the X_txt
    ''' DataTable and, when a list file is open, appended as a semicolon line. A list name not in
    ''' ExportTabellen is ignored, and a record key that is not a listed column is dropped.
    ''' </summary>
    Public Sub AddEntry(ByVal Liste As String, ByVal Record As Dictionary(Of String, String))
        If ExportTabellen.ContainsKey(Liste) = True Then
            Dim Columns As String() = ExportTabellen(Liste).Split(New Char() {";"(0)})
            Dim line As String = ""
            Dim newRow As DataRow = Nothing
            If DatenBank.Tables.Contains(Liste & "_txt") Then
                newRow = DatenBank.Tables(Liste & "_txt").NewRow
            End If
            For Each column In Columns
                Dim help As String = ""
                If Record.ContainsKey(column) Then
                    ' Semicolons inside values become colons so they cannot split a field; with
                    ' columns Nr;Name and the record Nr=5, Name=A;B the file line is 5;A:B.
                    help = Record(column).Replace(";", ":")
                    ' Typed conversion only happens when the report table and the column are known
                    ' from CheckTabellen; otherwise the value goes to the file alone.
                    If newRow Is Nothing = False AndAlso ReportTabellen.ContainsKey(Liste & "_txt") AndAlso ReportTabellen(Liste & "_txt").ContainsKey(column) Then
                        Select Case ReportTabellen(Liste & "_txt")(column)
                            Case Datentypen.RealZahl
                                ' The double from ToDbl is stored into the Decimal column built
                                ' for number fields.
                                newRow.Item(column) = TConvertClass.ToDbl(help, 0)
                            Case Datentypen.Bool
                                newRow.Item(column) = TConvertClass.ToBoolean(help, False)
                            Case Datentypen.Number
                                newRow.Item(column) = TConvertClass.ToInt(help, 0)
                            Case Datentypen.Datum
                                ' An empty text gives DBNull; any other text is parsed by CDate
                                ' with the current culture, and text it cannot parse throws out of
                                ' AddEntry.
                                If help.Length > 0 Then
                                    newRow.Item(column) = CDate(help)
                                Else
                                    newRow.Item(column) = System.DBNull.Value
                                End If

                            Case Datentypen.ZeichenKette
                                newRow.Item(column) = help
                            Case Else
                                LogManager.GetCurrentClassLogger.Error("Unbekannter Datentyp")
                        End Select

                    End If

                End If
                If Files.ContainsKey(Liste) Then
                    If line.Length > 0 Then
                        line = line & ";"
                    End If
                    line = line & help
                End If
            Next
            If newRow Is Nothing = False Then
                DatenBank.Tables(Liste & "_txt").Rows.Add(newRow)
            End If
            If Files.ContainsKey(Liste) Then
                Files(Liste).WriteLine(line)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes every list file opened by InitFiles; the entries stay in Files, and Files must exist,
    ''' so InitFiles must have run first.
    ''' </summary>
    Public Sub CloseFiles()
        For Each kvp As KeyValuePair(Of String, TFile) In Files
            kvp.Value.Close()
        Next
    End Sub

    ''' <summary>
    ''' Returns False for the list archives in any letter case and leaves FileName as it was; every
    ''' other list gets its .dat path.
    ''' </summary>
    Private Function IsStammdaten(ListName As String, ByRef FileName As String) As Boolean
        Dim ok As Boolean = True

        Select Case ListName.ToLower
            Case "archives"
                ok = False
            Case Else
                ' DataPath C:/d and list Customers give C:/d/usr/data/customers.dat.
                FileName = m_DataPath & "/" & m_StdDataPath & ListName.ToLower & m_StdExtension

        End Select

        Return ok
    End Function


    ''' <summary>
    ''' For archives, GetDatContent is called on a TDatFile that never had Load called.
    ''' </summary>
    Private Function LoadDatFile(ListenName As String) As TDynamicDictionary(Of Integer, Dictionary(Of String, String))
        Dim DatFile As New TDatFile
        Dim FileName As String = ""
        If IsStammdaten(ListenName, FileName) Then
            DatFile.Load(FileName)
        End If
        Return DatFile.GetDatContent
    End Function

    ''' <summary>
    ''' Displays a report whose list files are written here from .dat master data rather than
    ''' through AddEntry. Unlike InitFiles, it takes IniName as a full path, joins the layout path
    ''' with a slash, reads no PARAM_n groups and fills no &amp; lists; any exception is caught and
    ''' logged.
    ''' </summary>
    Public Sub ShowMaintanceDataReport(ByVal IniName As String)

        Dim ListenName As String

        Try
            IniFile = New TIniFile
            m_Ini_Name = IniName

            IniFile.Load(m_Ini_Name, True)

            RptName = IniFile.GetString("Settings", "report", "")
            If RptName <> "" Then
                Dim sreport As String = RptName
                RptName = RptPath & "/" & RptName & ".rpt"
                ReadTabellen()


                ExportTabellen = IniFile.GetSectionLines(sreport)
                Dim KopfKeys As String()

                For Each ListenName In ExportTabellen.Keys
                    'alle textfiles (listen) mit den in ini angegebennen FED's in Datei eintragen
                    Dim _file As New TFile("", TFile.FileOpenMode.Read, TFile.FileType.Binary, Nothing)

                    ' Each list file is recreated in the OdbcPath folder with code page 850 and
                    ' starts with the column line.
                    _file.Open(m_Var_Path & "/" & ListenName & m_TxtExtension, TFile.FileOpenMode.Create, TFile.FileType.Text, Encoding.GetEncoding(850))

                    _file.WriteLine(ExportTabellen(ListenName))

                    Dim AllRecords As TDynamicDictionary(Of Integer, Dictionary(Of String, String)) = LoadDatFile(ListenName)

                    KopfKeys = ExportTabellen(ListenName).Split(";")
                    ' Fields follow the header order; with header Nr;Name, a record holding only
                    ' Name=X is written as ;X.
                    For Each rec As KeyValuePair(Of Integer, Dictionary(Of String, String)) In AllRecords
                        Dim Zeile = ""
                        Dim Record As Dictionary(Of String, String) = rec.Value
                        For Each columnName In KopfKeys

                            Dim help As String = ""
                            If Record.ContainsKey(columnName) = True Then
                                help = Record(columnName).Replace(";", ":")
                            End If
                            If Zeile.Length > 0 Then Zeile = Zeile & ";"
                            Zeile = Zeile & help
                        Next
                        ' Daten Eintragen
                        _file.WriteLine(Zeile)

                    Next rec

                    _file.Close()
                Next
                ' DisplayReport shows the form modally, so this returns only when the viewer form
                ' is closed.
                DisplayReport()
            End If
        Catch ex As Exception
            LogManager.GetCurrentClassLogger.ErrorException("ShowMaintanceDataReport" & IniName, ex)
        End Try

    End Sub

    ' Schreibt die gesetzten Parameterfelder in das Files, Diese Datei wird nach aussen übergeben
    ' und kann dann für has Verändern von parametern sein (falls die Vorgaben nicht passen.) 
    Public Function SaveParameterFields(ByVal FileName As String) As Boolean
        ' Writes the current parameter values of the loaded report, one name~value line per
        ' discrete value, followed by an empty line, and returns True when writing finished
        ' without an exception. Parameters without a current value are not written.
        Dim txtfile As TFile = Nothing
        Try
            txtfile = New TFile(FileName, TFile.FileOpenMode.Create, TFile.FileType.Text, Nothing)
            Dim aussage As String
            Dim value As String
            SaveParameterFields = False
            For Each oparam As ParameterField In RepDoc.ParameterFields

                If oparam.HasCurrentValue Then
                    aussage = oparam.Name
                    For Each val As ParameterDiscreteValue In oparam.CurrentValues
                        value = val.Value.ToString
                        ' A parameter Count with current values 3 and 4 gives the lines Count~3
                        ' and Count~4.
                        txtfile.WriteLine(aussage & "~" & value)
                    Next
                Else
                    SaveParameterFields = False
                End If
            Next
            txtfile.WriteLine("")
            txtfile.Close()
            SaveParameterFields = True
        Catch ex As Exception
            If txtfile IsNot Nothing Then txtfile.Close()
            SaveParameterFields = False

        End Try

    End Function

    ''' <summary>
    ''' Copies every key and value of [PARAM_n] into group n.
    ''' </summary>
    Private Sub ExtractParameterFieldsFromIni(ByVal IniFile As TIniFile, SectionId As Integer)

        Dim Section = IniFile.GetSectionLines("PARAM_" & SectionId)
        Dim key As String
        Dim value As String
        For Each key In Section.Keys
            value = Section(key)
            ' Dictionary.Add throws on a key the group already holds, for example when InitFiles
            ' runs twice on one instance.
            Me.ParamDict(SectionId).Add(key, value)
        Next
    End Sub

    ''' <summary>
    ''' Prepares RepDoc on a new viewer: data is bound unless DirectDataBaseReport is True with no
    ''' server change, and formula texts are translated only without a server change.
    ''' DirectDataBaseReport False with DoChange False binds and translates, DoChange True binds to
    ''' the server without translating, and DirectDataBaseReport True with DoChange False does
    ''' neither. Assigning the new viewer to the WithEvents field moves the ReportRefresh handler to
    ''' it.
    ''' </summary>
    Private Sub InReport()

        ' Crystal
        Me.Viewer = New CrystalReportViewer
        ' DirectDataBaeReports brauchen keinen Mapping Vorgang mehr. Alle anderen versionen müssen hier noch gemerged werden.
        If Me.m_DirectDatabase = False Or ChangeSqlServer.DoChange Then
            MapDataBase()
            If ChangeSqlServer.DoChange = False Then
                TranslateFormulaAndLng()
            End If

        End If
        ' Parameters and filter ids are applied after Refresh, as the last step before the viewer
        ' gets the document.
        RepDoc.Refresh()
        FillParamaterFields(RepDoc)

        Viewer.ReportSource = RepDoc
    End Sub

    ''' <summary>
    ''' Returns the given name when it names a valid printer; otherwise asks the user with a print
    ''' dialog, and on cancel returns the original name unchanged.
    ''' </summary>
    Private Function GetPrinterName(ByVal PrinterName) As String


        Dim PrinterSettings As New Printing.PrinterSettings
        PrinterSettings.PrinterName = PrinterName
        If PrinterSettings.IsValid = False Then
            Dim dialg As New PrintDialog
            dialg.UseEXDialog = True
            dialg.ShowNetwork = True

            If dialg.ShowDialog = DialogResult.OK Then
                PrinterName = dialg.PrinterSettings.PrinterName
                LogManager.GetCurrentClassLogger.Info("User selected printer>" + PrinterName + "<")
            End If

        End If
        GetPrinterName = PrinterName
    End Function

    ''' <summary>
    ''' InReport runs outside the Try, so errors while binding data or parameters reach the caller,
    ''' while printing errors are only logged.
    ''' </summary>
    Sub PrintReport(ByVal PrinterName As String)
        InReport()

        Try
            PrinterName = GetPrinterName(PrinterName)

            ' Setzen der Printer-Kopfdaten 

            RepDoc.PrintOptions.PrinterName = PrinterName
            RepDoc.PrintOptions.PaperOrientation = PaperOrientation.DefaultPaperOrientation
            RepDoc.PrintOptions.PaperSize = PaperSize.DefaultPaperSize
            RepDoc.PrintOptions.PaperSource = PaperSource.Auto
            RepDoc.PrintOptions.PrinterDuplex = PrinterDuplex.Default
            ' One copy, not collated; start and end page 0 print all pages.
            RepDoc.PrintToPrinter(1, False, 0, 0)

            ' The document is closed after printing, so printing or displaying again needs the
            ' layout loaded anew through InitFiles or ShowMaintanceDataReport.
            RepDoc.Close()
        Catch ex As Exception
            LogManager.GetCurrentClassLogger.ErrorException("Exception in PrintReport with printer:" & PrinterName & ". Exception Type:" & ex.Message, ex)
        End Try
        
    End Sub

    ''' <summary>
    ''' Replaces the placeholders with the local time, [&amp;date] as yyyyMMdd and [&amp;datetime]
    ''' as yyyyMMdd_HHmmss, so report_[&amp;date].pdf becomes report_ plus eight digits plus .pdf.
    ''' </summary>
    Private Sub DoDateTimeReplacing(ByRef FileName As String)
        FileName = FileName.Replace("[&date]", Now.ToString("yyyyMMdd"))
        FileName = FileName.Replace("[&datetime]", Now.ToString("yyyyMMdd_HHmmss"))
    End Sub
    ''' <summary>
    ''' Exports to FileName after placeholder expansion; FileName is ByRef so the caller receives
    ''' the expanded name. Types pdf, rtf, xls and doc match in any case; any other type is logged
    ''' and nothing is written, but the form is still hidden and the document closed.
    ''' </summary>
    Sub ExportReport(ByRef FileName As String, ByVal ExportType As String)

        Try

            LogManager.GetCurrentClassLogger.Debug("Beginne Exportiere Report: " & FileName & " vom Typ:" & ExportType)
            DoDateTimeReplacing(FileName)
            LogManager.GetCurrentClassLogger.Debug("Dateiname nach Replace:" & FileName)
            InReport()

            Select Case ExportType.ToLower

                Case "pdf"
                    Me.RepDoc.ExportToDisk(ExportFormatType.PortableDocFormat, FileName)

                Case "rtf"
                    Me.RepDoc.ExportToDisk(ExportFormatType.RichText, FileName)
                Case "xls"
                    Me.RepDoc.ExportToDisk(ExportFormatType.Excel, FileName)
                Case "doc"
                    Me.RepDoc.ExportToDisk(ExportFormatType.WordForWindows, FileName)
                Case Else
                    LogManager.GetCurrentClassLogger.Error("Unknown type" & ExportType)
            End Select
            Me.Hide()

            LogManager.GetCurrentClassLogger.Debug("Ende Exportiere Report")

            RepDoc.Close()
        Catch ex As Exception
            LogManager.GetCurrentClassLogger.ErrorException("ExportReport" & FileName & ExportType, ex)
        End Try

    End Sub
    ''' <summary>
    ''' Reads a separator-delimited text file whose first line holds the column names, trimmed, into
    ''' a DataTable of string columns; later lines become rows by position, so fields are matched to
    ''' the header by order.
    ''' </summary>
    Private Function GetDataTable(ByVal path As String, ByVal seperator As Char) As DataTable
        Dim Datatable As New DataTable
        Dim fs As FileStream
        fs = New FileStream(path, FileMode.Open)


        ' Read with Encoding.Default, the system's ANSI code page; disposing the reader also
        ' closes fs.
        Using sr As New StreamReader(fs, Encoding.Default)
            Dim line As String = sr.ReadLine()
            For Each col In line.Split(New Char() {seperator})
                Datatable.Columns.Add(col.Trim)
            Next
            Do While sr.Peek > -1
                line = sr.ReadLine()
                ' Data lines are not trimmed; a line with more fields than header columns makes
                ' Rows.Add throw, and one with fewer leaves the trailing columns null.
                Datatable.Rows.Add(line.Split(seperator))
            Loop
        End Using

        Return Datatable

    End Function
    ''' <summary>
    ''' Binds one report or subreport. With a server change every table is logged on to the SQL
    ''' Server from ChangeSqlServer; otherwise each table gets a copy of its DatenBank table, first
    ''' filled from &lt;table&gt;.txt in the OdbcPath folder unless the table belongs to an ini
    ''' list.
    ''' </summary>
    Private Sub MapDataBase(ByRef Report As ReportDocument)

        Dim helpColName As String
        Dim FileName As String

        Dim textDatatable As DataTable
        Dim textrow As DataRow
        Dim sqlDataAdapter As Data.SqlClient.SqlDataAdapter
        Dim sqlrow As DataRow
        Dim selectString As String

        If ChangeSqlServer.DoChange Then

            ' OLE DB logon properties for the SQLOLEDB provider, handed to Crystal both as
            ' QE_LogonProperties and as the logon properties below.
            Dim logonAttributes As DbConnectionAttributes = New DbConnectionAttributes
            logonAttributes.Collection.Set("Auto Translate", "-1")
            logonAttributes.Collection.Set("Connect Timeout", "15")
            logonAttributes.Collection.Set("Data Source", ChangeSqlServer.Server)
            logonAttributes.Collection.Set("General Timeout", "0")
            logonAttributes.Collection.Set("Initial Catalog", ChangeSqlServer.Catalog)
            ' Windows authentication is used exactly when UsePassword is False.
            logonAttributes.Collection.Set("Integrated Security", Not ChangeSqlServer.UsePassword)
            logonAttributes.Collection.Set("Locale Identifier", "5129")
            logonAttributes.Collection.Set("OLE DB Services", "-5")
            logonAttributes.Collection.Set("Provider", "SQLOLEDB")
            logonAttributes.Collection.Set("Tag with column collation when possible", "0")
            logonAttributes.Collection.Set("Use DSN Default Properties", False)
            logonAttributes.Collection.Set("Use Encryption for Data", "0")


            Dim info As ConnectionInfo = New ConnectionInfo()
            info.LogonProperties.Clear()
            info.Attributes.Collection.Clear()
            info.DatabaseName = ChangeSqlServer.Catalog
            info.ServerName = ChangeSqlServer.Server
            info.UserID = ChangeSqlServer.User
            info.Password = ChangeSqlServer.Password
            info.Type = ConnectionInfoType.SQL
            info.AllowCustomConnection = True

            info.Attributes.Collection.Set("Database DLL", "crdb_ado.dll")
            info.Attributes.Collection.Set("QE_DatabaseName", ChangeSqlServer.Catalog)
            info.Attributes.Collection.Set("QE_DatabaseType", "OLE DB (ADO)")
            info.Attributes.Collection.Set("QE_LogonProperties", logonAttributes)
            info.Attributes.Collection.Set("QE_ServerDescription", ChangeSqlServer.Server)
            info.Attributes.Collection.Set("QE_SQLDB", True)
            info.Attributes.Collection.Set("SSO Enabled", False)
            info.LogonProperties = logonAttributes.Collection

            ' The same ConnectionInfo is applied to each table of this report.
            For Each rptTable As CrystalDecisions.CrystalReports.Engine.Table In Report.Database.Tables
                rptTable.LogOnInfo.ConnectionInfo = info
                rptTable.ApplyLogOnInfo(rptTable.LogOnInfo)
            Next

        Else

            ' A table X_txt counts as an ini list when the section lists X or &X; such tables take
            ' the rows AddEntry or VerarbDatabaseTable put into DatenBank, while all others are
            ' read from their text file.
            For Each rptTable As CrystalDecisions.CrystalReports.Engine.Table In Report.Database.Tables
                Dim TableName As String = rptTable.Name

                ' überprüfen ob eine sql-Verbindung benötigt wird.
                If ExportTabellen.ContainsKey(TableName.Replace("_txt", "")) Or
                   ExportTabellen.ContainsKey("&" & TableName.Replace("_txt", "")) Or
                   ChangeSqlServer.DoChange Then
                    Dim sqlDataset As DataSet
                    If ChangeSqlServer.DoChange = True Then
                        sqlDataset = New DataSet
                        selectString = "SELECT "
                        For Each column As DataColumn In DatenBank.Tables(TableName).Columns()
                            selectString = selectString & column.ColumnName & ", "
                        Next
                        selectString = Mid(selectString, 1, selectString.Length - 2)
                        selectString = selectString & " From " & TableName

                        sqlDataAdapter = New Data.SqlClient.SqlDataAdapter(selectString, DatenbankConnection)
                        sqlDataAdapter.Fill(sqlDataset, TableName)
                        DatenBank.Tables(TableName).Rows.Clear()
                        For Each sqlrow In sqlDataset.Tables(TableName).Rows
                            textrow = DatenBank.Tables(TableName).NewRow
                            For Each column As DataColumn In DatenBank.Tables(TableName).Columns()
                                helpColName = column.ColumnName
                                textrow(helpColName) = sqlrow(helpColName)
                            Next
                            DatenBank.Tables(TableName).Rows.Add(textrow)
                        Next
                    End If

                    ' The report receives a copy, so rows added to DatenBank afterwards do not
                    ' reach it until InReport runs again.
                    Report.Database.Tables(TableName).SetDataSource(DatenBank.Tables(TableName).Copy)
                Else
                    ' Table Orders_txt is read from Orders.txt in the OdbcPath folder.
                    FileName = TFile.BuildCompleteFileName(OdbcPath, TableName.Replace("_txt", ".txt"))
                    textDatatable = GetDataTable(FileName, ";")
                    Dim cnt = 0
                    For Each fileRow As DataRow In textDatatable.Rows
                        Try
                            textrow = DatenBank.Tables(TableName).NewRow

                            For Each column As DataColumn In DatenBank.Tables(TableName).Columns()
                                helpColName = column.ColumnName
                                ' Assigning the file's text to the typed column converts it; a
                                ' missing header column or an unconvertible value throws, and only
                                ' that row is skipped.
                                textrow(helpColName) = fileRow(helpColName)
                            Next
                            DatenBank.Tables(TableName).Rows.Add(textrow)
                            ' cnt counts rows already added, so the log names the number of good
                            ' rows before the failing one rather than its file line.
                            cnt += 1
                        Catch ex As Exception
                            LogManager.GetCurrentClassLogger.ErrorException("Fehlerhafte Daten in Datei: " & FileName & " Zeile: " & cnt & " Datensatz wurde ignoriert! " & ex.Message, ex)

                        End Try
                    Next

                    Try
                        ' übergeben einer datatable an den report
                        Report.Database.Tables(TableName).SetDataSource(DatenBank.Tables(TableName).Copy)
                    Catch ex As Exception
                        LogManager.GetCurrentClassLogger.ErrorException("ACHTUNG Datei: " & FileName & " konnte nicht in Tabelle " & TableName & " umgemapt werden." & ex.Message, ex)

                    End Try

                End If

            Next

        End If
    End Sub

    ''' <summary>
    ''' Binds the main report and then each subreport; a subreport table with a main report table's
    ''' name shares its DatenBank table.
    ''' </summary>
    Private Sub MapDataBase()
        MapDataBase(RepDoc)
        For Each sreport As CrystalDecisions.CrystalReports.Engine.ReportDocument In RepDoc.Subreports
            MapDataBase(sreport)
        Next

    End Sub


    ''' <summary>
    ''' Filter ids must be set before DisplayReport, PrintReport or ExportReport; they stay until
    ''' cleared.
    ''' </summary>
    Public Sub ClearFilterIds()
        Filter_Ids.Clear()
    End Sub
    Public Sub AddFilterId(id As Long)
        Filter_Ids.Add(id)
    End Sub

    Private ReadOnly Property Filter_Ids As List(Of Long)
        Get
            Return m_Filter_Ids
        End Get
    End Property

    ''' <summary>
    ''' For each report parameter: a name found in the selected PARAM group gets that text converted
    ''' to the parameter's type; names starting with rep_filter_id in any case get one value per
    ''' filter id; names starting with pm-@ are left alone; all others are only logged.
    ''' </summary>
    Private Sub FillParamaterFields(ByRef Report As ReportDocument)

        Dim manyValues As New CrystalDecisions.Shared.ParameterValues
        Dim DiscreteValue As New CrystalDecisions.Shared.ParameterDiscreteValue
        Dim fieldvalue As Object = Nothing
        For Each oparam As ParameterFieldDefinition In Report.DataDefinition.ParameterFields
            If Me.ParamDict(CrystalParameterGroupId).ContainsKey(oparam.Name) Then
                Try


                    NLog.LogManager.GetCurrentClassLogger.Debug(oparam.Name & " wird ersetzt durch " & Me.ParamDict(CrystalParameterGroupId)(oparam.Name))
                    Select Case oparam.ValueType
                        Case FieldValueType.StringField
                            fieldvalue = Me.ParamDict(CrystalParameterGroupId)(oparam.Name)
                        Case FieldValueType.NumberField
                            fieldvalue = 0
                            ' TryParse uses the current culture; text it cannot parse yields 0, so
                            ' an empty or malformed value becomes 0 rather than an error.
                            Double.TryParse(Me.ParamDict(CrystalParameterGroupId)(oparam.Name), fieldvalue)
                        Case FieldValueType.BooleanField
                            ' boolean:
                            fieldvalue = True
                            ' Only true or false in any case parse; any other text, such as yes,
                            ' yields False because TryParse writes False on failure, replacing the
                            ' True set above.
                            Boolean.TryParse(Me.ParamDict(CrystalParameterGroupId)(oparam.Name), fieldvalue)
                        Case Else
                            ' Such a parameter is left as it is rather than given the value of another.
                            NLog.LogManager.GetCurrentClassLogger.Debug("Nicht implementierter Datentyp " & oparam.ValueType.ToString())
                            Continue For
                    End Select

                    DiscreteValue.Value = fieldvalue
                    ' Each parameter gets its own value collection holding the single converted
                    ' value.
                    manyValues = New CrystalDecisions.Shared.ParameterValues
                    manyValues.Add(DiscreteValue)
                    oparam.ApplyCurrentValues(manyValues)
                Catch ex As Exception
                    NLog.LogManager.GetCurrentClassLogger.ErrorException("Fehler beim Mappen von " & oparam.Name & " Fehler:" & ex.Message, ex)
                End Try
            ElseIf oparam.Name().ToLower.StartsWith("rep_filter_id") Then
                ' The parameter's existing current values are cleared and replaced by the filter
                ' ids; with no ids it ends up with no values.
                manyValues = oparam.CurrentValues()

                manyValues.Clear()

                For Each id In Me.Filter_Ids
                    fieldvalue = id

                    DiscreteValue.Value = fieldvalue
                    ' DiscreteValue is reused for every id, so each entry is a clone; adding it
                    ' directly would put one shared object, holding the last id, in every slot.
                    manyValues.Add(DiscreteValue.Clone)
                Next
                oparam.ApplyCurrentValues(manyValues)
            ElseIf oparam.Name().ToLower.StartsWith("pm-@") Then

            Else
                NLog.LogManager.GetCurrentClassLogger.Debug(oparam.Name & " vom Typ: " & oparam.ValueType.ToString() & " nicht gemapt ")


            End If

        Next

    End Sub


    ''' <summary>
    ''' Replaces the text of formula fields named formula_* or lng_* in any case with translations
    ''' from up to two ini files next to the main ini: &lt;name&gt;.lng, then
    ''' &lt;name&gt;.&lt;Language&gt;; the later file wins and a missing key keeps the earlier text.
    ''' A changed formula that fails Crystal's syntax check is logged and its previous text
    ''' restored.
    ''' </summary>
    Private Sub TranslateFormulaAndLng(ByRef Report As ReportDocument)
        Dim LngFileNameEng As String
        Dim LngFileNameLanguage As String

        Dim ErrString As String

        Dim LngIniEng As TIniFile = Nothing
        Dim LngIniLanguage As TIniFile = Nothing


        ' With m_Ini_Name C:/r/sales.ini this is C:/r/sales.lng; a missing or unloadable file is
        ' marked by an empty name and skipped.
        LngFileNameEng = Me.m_Ini_Name.Replace(".ini", ".lng")
        If TFile.Exists(LngFileNameEng) Then
            LngIniEng = New TIniFile
            If LngIniEng.Load(LngFileNameEng, True) Then
                'ok gefunden nichts weiteres zu tun
            Else
                LngFileNameEng = ""
            End If
        Else
            LngFileNameEng = ""
        End If


        ' Language de gives C:/r/sales.de.
        LngFileNameLanguage = Me.m_Ini_Name.Replace(".ini", "." + Me.Language)
        If TFile.Exists(LngFileNameLanguage) Then

            LngIniLanguage = New TIniFile
            If LngIniLanguage.Load(LngFileNameLanguage, True) Then
                'ok gefunden nichts weiteres zu tun
            Else
                LngFileNameLanguage = ""
            End If
        Else
            LngFileNameLanguage = ""
        End If

        Dim FormulaField As Global.CrystalDecisions.CrystalReports.Engine.FormulaFieldDefinition
        ' Crystal
        Dim fieldname As String
        Dim fieldText As String
        Dim section As String

        For Each FormulaField In Report.DataDefinition.FormulaFields
            fieldname = FormulaField.Name
            fieldText = FormulaField.Text

            If fieldname.ToLower.StartsWith("formula_") Or fieldname.ToLower.StartsWith("lng_") Then

                section = "Translate"
                ' formula_ fields are looked up in [Formula] and lng_ fields in [Translate], with
                ' the field name as key.
                If fieldname.ToLower.StartsWith("formula") Then
                    section = "Formula"
                End If

                If Not LngFileNameEng = "" Then
                    fieldText = LngIniEng.GetString(section, fieldname, fieldText)
                End If

                If Not LngFileNameLanguage = "" Then
                    fieldText = LngIniLanguage.GetString(section, fieldname, fieldText)
                End If

                ' Only a differing, non-Nothing text is written back and checked.
                If Not FormulaField.Text = fieldText And Not (fieldText Is Nothing) Then
                    Dim OldFieldText = FormulaField.Text
                    Report.DataDefinition.FormulaFields(fieldname).Text = fieldText
                    ErrString = ""
                    If FormulaField.Check(ErrString) = False Then
                        LogManager.GetCurrentClassLogger.Error(ErrString)
                        Report.DataDefinition.FormulaFields(fieldname).Text = OldFieldText
                    End If

                End If

            End If

        Next

    End Sub
    ''' <summary>
    ''' Applies translations to the main report and then to each subreport.
    ''' </summary>
    Private Sub TranslateFormulaAndLng()
        TranslateFormulaAndLng(RepDoc)
        For Each sreport As CrystalDecisions.CrystalReports.Engine.ReportDocument In RepDoc.Subreports
            TranslateFormulaAndLng(sreport)
        Next
    End Sub

    ''' <summary>
    ''' Prepares the report, docks the viewer into this form with its toolbar enabled and shows the
    ''' form modally; any exception, including one from InReport, is logged, and the dialog is not
    ''' shown if it occurs before ShowDialog.
    ''' </summary>
    Public Sub DisplayReport()

        Try
            InReport()
            Viewer.Parent = Me
            Viewer.ShowExportButton = True
            Viewer.ShowCloseButton = True
            Viewer.ShowGotoPageButton = True
            Viewer.ToolPanelView = ToolPanelViewType.GroupTree
            Viewer.ShowGroupTreeButton = True
            Viewer.ShowPageNavigateButtons = True
            Viewer.ShowPrintButton = True
            Viewer.ShowRefreshButton = True
            Viewer.ShowTextSearchButton = True
            Viewer.ShowZoomButton = True
            Viewer.Dock = DockStyle.Fill
            Viewer.ShowLogo = False
            Viewer.ShowParameterPanelButton = True
            ' Parameter values are kept when the user refreshes, and ReportRefreshHandler supplies
            ' the current filter ids.
            Viewer.ReuseParameterValuesOnRefresh = True

            ShowDialog()
        Catch ex As Exception
            LogManager.GetCurrentClassLogger.ErrorException("DisplayReport", ex)
        End Try

    End Sub

    ''' <summary>
    ''' On each viewer refresh, clears the viewer's parameter info and, if the report has a
    ''' parameter named exactly rep_filter_id, adds a new field holding one discrete value per
    ''' current filter id.
    ''' </summary>
    Private Sub ReportRefreshHandler(ByVal Source As Object, ByVal e As CrystalDecisions.Windows.Forms.ViewerEventArgs) _
     Handles Viewer.ReportRefresh

        Dim pField As ParameterField = Nothing
        Dim sValue As New CrystalDecisions.Shared.ParameterDiscreteValue()
        For Each oparam As ParameterFieldDefinition In RepDoc.DataDefinition.ParameterFields
            If oparam.Name = "rep_filter_id" Then
                pField = New ParameterField
                pField.Name = oparam.Name
                pField.CurrentValues.Clear()
                For Each id In Filter_Ids
                    sValue = New CrystalDecisions.Shared.ParameterDiscreteValue
                    sValue.Value = id
                    pField.CurrentValues.Add(sValue)
                Next
                pField.HasCurrentValue = True
            End If
        Next

        Viewer.ParameterFieldInfo.Clear()

        If Not pField Is Nothing Then
            Viewer.ParameterFieldInfo.Add(pField)
        End If

    End Sub
    ''' <summary>
    ''' Target SQL Server for InReport and MapDataBase; nothing changes unless DoChange is True.
    ''' </summary>
    Public Class ChangeSqlServerClass
        Private m_DoChange As Boolean = False
        Private m_Server As String = ""
        Private m_Catalog As String = ""
        ''' <summary>
        ''' False means Windows authentication; True sends User and Password.
        ''' </summary>
        Private m_UsePassword As Boolean = False
        Private m_User As String = ""
        Private m_Password As String = ""


        Public Property DoChange() As Boolean
            Get
                Return m_DoChange
            End Get
            Set(ByVal Value As Boolean)
                m_DoChange = Value
            End Set
        End Property

        Public Property UsePassword() As Boolean
            Get
                Return m_UsePassword
            End Get
            Set(ByVal Value As Boolean)
                m_UsePassword = Value
            End Set
        End Property

        Public Property Server() As String
            Get
                Return m_Server
            End Get
            Set(ByVal Value As String)
                m_Server = Value
            End Set
        End Property


        Public Property Catalog() As String
            Get
                Return m_Catalog
            End Get
            Set(ByVal Value As String)
                m_Catalog = Value
            End Set
        End Property

        Public Property User() As String
            Get
                Return m_User
            End Get
            Set(ByVal Value As String)
                m_User = Value
            End Set
        End Property

        Public Property Password() As String
            Get
                Return m_Password
            End Get
            Set(ByVal Value As String)
                m_Password = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Plain holder of SQL Server logon values; the parameterless constructor keeps the defaults,
    ''' which select integrated security.
    ''' </summary>
    Public Class SqlServerLogonInfoClass
        Public ServerName As String = ""
        Public DatabaseName As String = ""
        Public IntegratedSecurity As Boolean = True
        Public User As String = ""
        Public Password As String = ""

        Public Sub New()

        End Sub
        Public Sub New(Sever As String, DB As String, Security As Boolean, Benutzer As String, Pass As String)
            Me.ServerName = Sever
            Me.DatabaseName = DB
            Me.IntegratedSecurity = Security
            Me.User = Benutzer
            Me.Password = Pass
        End Sub
    End Class


End Class
