' Hosts the export's main window. On first show it reads defaults from etc/sqlexport.ini, lets
' command-line arguments override them, fills the date, path, outlet and mandant controls, and may
' start the export by itself. The export runs on a BackgroundWorker: DoWork copies the control
' values on the UI thread and passes them to the shared DoExportClass.DoExport. Messages from both
' the window and the export arrive through shared events and are marshalled to the UI thread,
' where they go into a log box and an appended log file. The controls are disabled while an export
' runs and re-enabled on completion, unless the run was started automatically, in which case the
' process ends.
Imports System.IO
Imports TSqlExport
Imports Nini
Imports ClassLibrary
Imports NLog


Public Class MainWindow
    Private export As New TSqlExport.DoExportClass
    ''' <summary>
    ''' Set from the ini go key or the GO argument and used once by the autostart timer. AutoStart,
    ''' by contrast, records how the current run was started.
    ''' </summary>
    Private AutoStartExport As Boolean = False
    ''' <summary>
    ''' Defaults to EUR. The ini currency key and then a CURRENCY argument may replace it, and
    ''' DoWork passes it to the export.
    ''' </summary>
    Private SystemCurrency As String
    ''' <summary>
    ''' Passed unchanged to DoExport. It comes from the ini decimal key with 100 as the default, and
    ''' a configured 0 is replaced by 1.
    ''' </summary>
    Private CurrencyFaktor As Double = 100
    ''' <summary>
    ''' Shared, so any code can post a log line without a reference to the window. MainWindow_Load
    ''' attaches the instance handler that writes the line out.
    ''' </summary>
    Public Shared Event DoAusgabeDebug(ByVal str As String)
    Public Shared Sub AusgabeDebug(ByVal Str As String)
        RaiseEvent DoAusgabeDebug(Str)
    End Sub
    ''' <summary>
    ''' Shared for the same reason as DoAusgabeDebug, which lets the worker thread lock and unlock
    ''' the window without holding a reference to it.
    ''' </summary>
    Public Shared Event DoEnableWindow(ByVal Value As Boolean)
    Public Shared Sub EnableWindow(ByVal value As Boolean)
        RaiseEvent DoEnableWindow(value)
    End Sub
    ''' <summary>
    ''' Opened lazily on the first log line and closed by CloseLogFile. Nothing means no file is
    ''' open.
    ''' </summary>
    Public LogFile As IO.StreamWriter = Nothing
    Private SpoolerThread As Threading.Thread = Nothing
    Private Sub MainWindow_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Both the application and the UI thread get German culture, so implicit date/string
        ' conversions in this window use the de-DE format, which the help text gives as
        ' dd.mm.yyyy.
        Application.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("de-DE")

        SQLServerToolStripMenuItem.Checked = True
        GDPDUToolStripMenuItem.Checked = False
        ' Messages from this window and from the export class both end up in
        ' AusgabeDebugMainWindow. Without these handlers the shared events would be raised with no
        ' listener.
        AddHandler DoAusgabeDebug, AddressOf AusgabeDebugMainWindow
        AddHandler TSqlExport.DoExportClass.DoAusgabeDebug, AddressOf AusgabeDebugMainWindow
        AddHandler DoEnableWindow, AddressOf EnableFormMainWindow

    End Sub
    Private Delegate Sub EnableFormDelegate(ByVal Value As Boolean)
    ''' <summary>
    ''' Enables or disables the three container panels together. It is reached through EnableWindow
    ''' from the worker thread, so it re-invokes itself on the UI thread when needed.
    ''' </summary>
    Public Sub EnableFormMainWindow(ByVal Value As Boolean)
        If Me.InvokeRequired Then
            Dim d As New EnableFormDelegate(AddressOf EnableFormMainWindow)
            Me.Invoke(d, (New Object() {Value}))
        Else
            If Value = False Then
                BottomPanel.Enabled = False
                MenueZeile.Enabled = False
                LogPanel.Enabled = False
            Else
                BottomPanel.Enabled = True
                MenueZeile.Enabled = True
                LogPanel.Enabled = True

            End If
        End If

    End Sub
    Private Delegate Sub AusgabeDebugDelegate(ByVal text As String)
    ''' <summary>
    ''' Builds a line as "timestamp / message", appends it to both the log file and the log box, and
    ''' scrolls the box to the end. When called from another thread it first re-invokes itself on
    ''' the UI thread.
    ''' </summary>
    Public Sub AusgabeDebugMainWindow(ByVal str As String)
        If Me.InvokeRequired Then
            Dim d As New AusgabeDebugDelegate(AddressOf AusgabeDebugMainWindow)
            Me.Invoke(d, (New Object() {str}))

        Else
            Dim Text As String = TConvertClass.DateTimeToStr(DateTime.Now) & " / " & str
            ' The first message of the session opens the file.
            If (LogFile Is Nothing) Then
                InitLogFile()
            End If
            LogFile.WriteLine(Text)
            LogWindow.Text &= Text & vbLf
            LogWindow.Focus()
            ' The text always ends with the line feed just added, so Length - 1 is never negative
            ' and puts the caret on the last line.
            LogWindow.SelectionStart = LogWindow.Text.Length - 1
            LogWindow.ScrollToCaret()
        End If
    End Sub
    Private Sub InitLogFile()
        Try
            ' Errors while creating the directory are ignored. If the directory still does not
            ' exist, the StreamWriter below throws instead. The path is relative to the current
            ' working directory.
            System.IO.Directory.CreateDirectory("var/log")
        Catch ex As Exception
        End Try
        ' True appends to an existing log. AutoFlush writes each line at once, so lines are kept
        ' even when an automatic run ends the process with End.
        LogFile = New IO.StreamWriter("var/log/posexport.log", True)
        LogFile.AutoFlush = True
    End Sub
    Private Sub CloseLogFile()
        ' Nothing is open before the first message.
        If LogFile Is Nothing Then Exit Sub
        LogFile.Close()
        LogFile = Nothing
    End Sub

    Private Sub Go_Click(sender As Object, e As EventArgs) Handles Go.Click
        'Call async wrapper which starts DoExport
        AutoStart = False
        BackgroundWorker1.RunWorkerAsync()

    End Sub
    ''' <summary>
    ''' Stores the data path. If &lt;path&gt;/etc/outlets.ini exists, it takes the outlet and
    ''' mandant numbers from that file's settings section and keeps the current field values for
    ''' missing keys.
    ''' </summary>
    Private Sub SetSelectPath(ByVal str As String)
        Dim strOutletsIni As String
        Dim IniSource As Config.IniConfigSource
        IniSource = New Config.IniConfigSource
        SelectPath.Text = str
        Try
            IniSource.CaseSensitive = False
            strOutletsIni = SelectPath.Text & "/etc/outlets.ini"
            If (TFile.Exists(strOutletsIni)) Then
                IniSource.Load(strOutletsIni)
                Dim OutLetSection As Config.IConfig = IniSource.Configs("settings")
                ' The section name is tried in three spellings. If none exists, OutLetSection
                ' stays Nothing, the GetInt call throws, and the empty Catch leaves both fields as
                ' they were.
                If OutLetSection Is Nothing Then
                    OutLetSection = IniSource.Configs("Settings")
                End If
                If OutLetSection Is Nothing Then
                    OutLetSection = IniSource.Configs("SETTINGS")
                End If
                ' Both id and outlet set the outlet field, and each defaults to the value before
                ' it, so outlet wins when both keys are present.
                OutletField.Value = OutLetSection.GetInt("id", OutletField.Value)
                OutletField.Value = OutLetSection.GetInt("outlet", OutletField.Value)
                MandantField.Value = OutLetSection.GetInt("mandant", MandantField.Value)

            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The user picks any file inside the data directory, and that file's folder becomes the data
    ''' path.
    ''' </summary>
    Private Sub SelectPath_Click(sender As Object, e As EventArgs) Handles SelectPath.Click
        Dim result As DialogResult
        Dim str As String
        Dim iLastSlash As Integer
        Dim fileDialog As New OpenFileDialog


        Try

            fileDialog.InitialDirectory = SelectPath.Text
            fileDialog.Filter = "Datenpfad|*.*"
            fileDialog.CheckPathExists = True
            fileDialog.CheckFileExists = False
            fileDialog.DereferenceLinks = False
            fileDialog.RestoreDirectory = True
            fileDialog.Title = "Bitte beliebige Datei im Datenpfad wühlen (z.B. office.exe)"
            result = fileDialog.ShowDialog(Me)
            If result = System.Windows.Forms.DialogResult.OK Then
                If fileDialog.FileName.IndexOfAny({"\"c, "/"c}) >= 0 Then
                    ' Example: for "C:\pos\office.exe" the last slash is at index 6, and Mid(…, 1,
                    ' 6) gives "C:\pos" without a trailing slash. SetSelectPath then appends
                    ' "/etc/outlets.ini".
                    iLastSlash = fileDialog.FileName.LastIndexOfAny({"\"c, "/"c})
                    str = Mid(fileDialog.FileName, 1, iLastSlash)

                    SetSelectPath(str)
                End If
            End If
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger().ErrorException(ex.ToString, ex)
            AusgabeDebug(ex.ToString)
        End Try

    End Sub
    ''' <summary>
    ''' Sets the TO picker, or the FROM picker for any other WhichPicker value, from a keyword or
    ''' date text, and returns the date as text for the caller. "archive" instead ticks
    ''' ArchivesOnly, leaves the picker alone and returns "archive".
    ''' </summary>
    Private Function SetDatePicker(ByVal WhichPicker As String, ByVal Parameter As String) As String
        Dim LastToday As New TimeSpan(-1, 0, 0, 0)
        Dim loopvalue As Integer = 1
        Dim SetDate As DateTimePicker = Nothing
        Dim dayOffset As TimeSpan
        Dim str As String = ""
        Dim Datum As DateTime
        Dim ok As Boolean
        Try
            If (WhichPicker = "TO") Then SetDate = DatePickerTo Else SetDate = DatePickerFrom

            ' For lastN, Mid from position 5 drops the four-letter keyword, so "last3" gives N = 3
            ' and an offset of -3 days. With no number, TryParse fails and sets loopvalue to 0, so
            ' "last" alone means today. The ToLower check makes "Last3" work the same way.
            If Parameter.ToLower.StartsWith("last") Then
                Parameter = Mid(Parameter, 5)
                ok = Integer.TryParse(Parameter, loopvalue)
                dayOffset = New TimeSpan(-loopvalue, 0, 0, 0)
                ' Rewriting Parameter sends both the last and next forms to the shared case below.
                Parameter = "last"
            End If
            If Parameter.ToLower.StartsWith("next") Then
                Parameter = Mid(Parameter, 5)
                ok = Integer.TryParse(Parameter, loopvalue)
                dayOffset = New TimeSpan(loopvalue, 0, 0, 0)
                Parameter = "next"
            End If
            Select Case Parameter.ToLower
                Case "last", "next"
                    Datum = Now.Add(dayOffset)
                    str = TConvertClass.DateToStr(Datum)
                    SetDate.Value = Datum
                Case "today"
                    str = TConvertClass.DateToStr(Now())
                    SetDate.Value = Now()
                Case "yesterday"
                    Datum = Now.Add(LastToday)
                    str = TConvertClass.DateToStr(Datum)
                    SetDate.Value = Datum
                Case "archive"
                    ArchivesOnly.Checked = True
                    str = "archive"
                Case Else
                    ' Any other text is parsed as a date. The picker then gets the date read back
                    ' from its own formatted text.
                    Datum = TConvertClass.StringToDate(Parameter)
                    str = TConvertClass.DateToStr(Datum)
                    SetDate.Value = TConvertClass.StringToDate(str)
            End Select
        Catch ex As Exception
            ' On failure the exception is shown, and str is returned as far as it was set, which
            ' is "" if the error came before the assignment.
            MsgBox(ex.ToString)
        End Try
        Return str
    End Function
    ''' <summary>
    ''' Keeps the two menu items mutually exclusive, sets the title, and sets the shared IsGdpdu
    ''' flag on DoExportClass, which CheckStartupParmaters also uses as the exportmode default.
    ''' </summary>
    Private Sub SetGdpuValue(ByVal value As Boolean)
        SQLServerToolStripMenuItem.Checked = Not value
        GDPDUToolStripMenuItem.Checked = value
        If value = True Then Me.Text = "GDPDU-Export" Else Me.Text = "SQL-Server-Export"
        TSqlExport.DoExportClass.IsGdpdu = value
    End Sub
    ''' <summary>
    ''' Applies settings in two layers: first the default section of etc/sqlexport.ini, then the
    ''' command-line arguments, which override any value they name. Date and path values go straight
    ''' into the controls. Outlet and mandant are gathered in locals and written to the fields after
    ''' both layers.
    ''' </summary>
    Private Sub CheckStartupParmaters()
        Dim strFrom, strTo, strPath As String
        Dim IniSource As Config.IniConfigSource
        Dim MandantId As Integer
        Dim Section As Config.IConfig
        Dim OutletId As Integer
        Dim strParameter() As String
        Dim iLoopvariable, Anzahl As Integer
        Dim args() As String
        Dim strParameterWhole As String
        Dim strGrossInCurrency As String
        IniSource = New Config.IniConfigSource

        ' These are implicit Date-to-String conversions under the culture set in MainWindow_Load.
        ' They stand until the ini or an argument replaces them.
        strFrom = Now
        strTo = Now()
        strPath = "."
        strGrossInCurrency = ""
        OutletId = 0
        MandantId = 0
        SystemCurrency = "EUR"
        Try
            Dim exportmode As String
            ' If the file is missing or unreadable, the outer Catch logs the error and every
            ' default above stays, including AutoStartExport = False.
            IniSource.Load("etc/sqlexport.ini")
            IniSource.CaseSensitive = False
            Section = IniSource.Configs("default")

            If (Section IsNot Nothing) Then
                Try
                    strFrom = SetDatePicker("FROM", Section.Get("from", "today"))
                Catch ex As Exception
                End Try
                Try
                    strTo = SetDatePicker("TO", Section.Get("to", "today"))
                Catch ex As Exception
                End Try
                Try
                    strPath = Section.Get("path", ".")
                    SetSelectPath(strPath)
                Catch ex As Exception
                End Try
                Try
                    CurrencyFaktor = Section.GetFloat("decimal", 100)
                    If CurrencyFaktor = 0 Then
                        CurrencyFaktor = 1
                    End If
                Catch ex As Exception
                End Try
                Try
                    SystemCurrency = Section.Get("currency", "EUR")
                Catch ex As Exception
                End Try
                Try
                    KeepColumn.Checked = Section.GetBoolean("keepcolumns", False)
                Catch ex As Exception
                End Try

                ' The default is OutletField.Value, which SetSelectPath has just read from the
                ' path's outlets.ini, so that file supplies the outlet when the ini has no outlet
                ' key. Mandant falls back to 1 instead.
                OutletId = Section.GetInt("outlet", OutletField.Value)
                MandantId = Section.GetInt("mandant", 1)

                ' Only an explicit "no" prevents the autostart. A missing go key also starts the
                ' export.
                If Section.Get("go", "") = "no" Then
                    AutoStartExport = False
                Else
                    AutoStartExport = True
                End If

                Try
                    ' The current IsGdpdu value gives the default, so a missing exportmode key
                    ' keeps the current mode. Any value other than gdpdu, compared
                    ' case-insensitively, selects SQL mode.
                    If TSqlExport.DoExportClass.IsGdpdu Then exportmode = "gdpdu" Else exportmode = "sql"
                    exportmode = Section.Get("exportmode", exportmode)
                    If exportmode.ToLower = "gdpdu" Then
                        SetGdpuValue(True)
                    Else
                        SetGdpuValue(False)
                    End If
                Catch ex As Exception
                End Try
                ' Each of these texts falls back to its current shared value when its key is
                ' missing.
                TSqlExport.DoExportClass.GdpduExportPath = Section.Get("gdpdupath", TSqlExport.DoExportClass.GdpduExportPath)
                TSqlExport.DoExportClass.GdpduTextMedia = Section.Get("gdpdumedia", TSqlExport.DoExportClass.GdpduTextMedia)
                TSqlExport.DoExportClass.GdpduTextName = Section.Get("gdpduname", TSqlExport.DoExportClass.GdpduTextName)
                TSqlExport.DoExportClass.GdpduTextLocation = Section.Get("gdpdulocation", TSqlExport.DoExportClass.GdpduTextLocation)
                TSqlExport.DoExportClass.GdpduTextComment = Section.Get("gdpducomment", TSqlExport.DoExportClass.GdpduTextComment)

            End If
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger().ErrorException(ex.ToString, ex)
            AusgabeDebug(ex.ToString)
        End Try

        args = Environment.GetCommandLineArgs()
        ' Index 0 of GetCommandLineArgs is the program itself, so the loop starts at 1.
        Anzahl = UBound(args)
        For iLoopvariable = 1 To Anzahl
            strParameterWhole = args(iLoopvariable)
            ' The number of pieces decides the form. "from=yesterday" gives 2 pieces (key and
            ' value), "go" gives 1, and "a=b=c" gives 3 and is rejected with the help text.
            strParameter = strParameterWhole.Split("="c)

            Select Case strParameter.Length
                Case 2
                    If strParameterWhole.Contains("=") Then
                        ' Keys are matched after ToUpper, so "From=" and "FROM=" mean the same.
                        Select Case strParameter(0).ToUpper

                            Case "FROM"
                                strFrom = SetDatePicker("FROM", strParameter(1))
                            Case "TO"
                                strTo = SetDatePicker("TO", strParameter(1))
                            Case "PATH"
                                strPath = strParameter(1)
                                Try
                                    SetSelectPath(strPath)
                                Catch ex As Exception
                                    MsgBox(ex.ToString)
                                End Try

                            Case "OUTLET"
                                Try
                                    ' The string is converted to Integer implicitly. A non-numeric
                                    ' value throws, and the empty Catch keeps the earlier outlet;
                                    ' MANDANT below works the same way.
                                    OutletId = strParameter(1)
                                Catch ex As Exception
                                End Try

                            Case "MANDANT"
                                Try
                                    MandantId = strParameter(1)
                                Catch ex As Exception
                                End Try

                            Case "CURRENCY"
                                Try
                                    SystemCurrency = strParameter(1)
                                Catch ex As Exception
                                End Try
                            Case Else
                                NLog.LogManager.GetCurrentClassLogger().Error("Unbekanntes Kommando " & strParameter(0) & " oder dieses Kommando unterstützt nicht einen Parmater")
                                AusgabeDebug("Unbekanntes Kommando " & strParameter(0) & " oder dieses Kommando unterstützt nicht einen Parmater")
                        End Select
                    Else
                        NLog.LogManager.GetCurrentClassLogger().Error("Parameter muss mit = vom Kommando getrennt sein. z.B. From=yesterday")
                        AusgabeDebug("Parameter muss mit = vom Kommando getrennt sein. z.B. From=yesterday")
                    End If
                Case 1
                    Select Case strParameter(0).ToUpper
                        ' ONLINE is only logged and changes nothing.
                        Case "ONLINE"
                            NLog.LogManager.GetCurrentClassLogger().Error("Online-Modus wird nicht mehr unterstützt. Bitte benutzen sie den SQL-Export-Service!")
                        Case "GO"
                            ' GO enables the autostart even when the ini says go=no, because
                            ' arguments are read after the ini.
                            AutoStartExport = True
                        Case "KEEPCOLUMNS"
                            KeepColumn.Checked = True
                        Case "HELP"
                            Dim strHelp As String = "Mügliche Kommandos " & vbCr &
                                                        " Ohne Parameter" & vbCr &
                                                        "   help - Zeigt diese Hilfe an" & vbCr &
                                                        "   go - startet den Export per Kommandozeile" & vbCr &
                                                        "   keepcolumns - Spalten nur anlegen wenn diese im Mapping enthalten sind " & vbCr &
                                                        " Mit einem Parmater" & vbCr &
                                                        "   from=<Datum>" & vbCr &
                                                        "   to=<Datum>" & vbCr &
                                                        "     <Datum> kann today,yesterday,archive oder dd.mm.yyyy sein" & vbCr &
                                                        "   path=<Datenpfad>" & vbCr &
                                                        "   outlet=<OutletNummer>" & vbCr &
                                                        "   mandant=<MandantenNummer>" & vbCr &
                                                        "currency=<SystemCurrencyString>"
                            MsgBox(strHelp)
                        Case Else
                            Dim strMsg As String = "Unbekanntes Kommando " & strParameter(0) & " oder Kommando benütig Parmater" & vbCr &
                                                        "Mügliche Kommandos " & vbCr &
                                                        " Ohne Parameter" & vbCr &
                                                        "   help - Zeigt diese Hilfe an" & vbCr &
                                                        "   go - startet den Export per Kommandozeile" & vbCr &
                                                        "   keepcolumns - Spalten nur anlegen wenn diese im Mapping enthalten sind " & vbCr &
                                                        " Mit einem Parmater" & vbCr &
                                                        "   from=<Datum>" & vbCr &
                                                        "   to=<Datum>" & vbCr &
                                                        "     <Datum> kann today,yesterday,archive oder dd.mm.yyyy sein" & vbCr &
                                                        "   path=<Datenpfad>" & vbCr &
                                                        "   outlet=<OutletNummer>" & vbCr &
                                                        "   mandant=<MandantenNummer>" & vbCr &
                                                        "currency=<SystemCurrencyString>"
                            MsgBox(strMsg)
                            NLog.LogManager.GetCurrentClassLogger().Error("Unbekanntes Kommando " & strParameter(0) & " oder Kommando benütig Parmater")
                            AusgabeDebug("Unbekanntes Kommando " & strParameter(0) & " oder Kommando benütig Parmater")
                    End Select
                Case Else
                    Dim strMsg As String = "Unbekanntes Kommando " & strParameter(0) & " oder dieses Kommando unterstützt keine " & strParameter.Length - 1 & " Parmater" & vbCr &
                                                        "Mügliche Kommandos " & vbCr &
                                                        " Ohne Parameter" & vbCr &
                                                        "   help - Zeigt diese Hilfe an" & vbCr &
                                                        "   go - startet den Export per Kommandozeile" & vbCr &
                                                        "   keepcolumns - Spalten nur anlegen wenn diese im Mapping enthalten sind " & vbCr &
                                                        " Mit einem Parmater" & vbCr &
                                                        "   from=<Datum>" & vbCr &
                                                        "   to=<Datum>" & vbCr &
                                                        "     <Datum> kann today,yesterday,archive oder dd.mm.yyyy sein" & vbCr &
                                                        "   path=<Datenpfad>" & vbCr &
                                                        "   outlet=<OutletNummer>" & vbCr &
                                                        "   mandant=<MandantenNummer>" & vbCr &
                                                        "currency=<SystemCurrencyString>"
                    MsgBox(strMsg)
                    NLog.LogManager.GetCurrentClassLogger().Error("Unbekanntes Kommando " & strParameter(0) & " oder dieses Kommando unterstützt keine " & strParameter.Length - 1 & " Parmater")
                    AusgabeDebug("Unbekanntes Kommando " & strParameter(0) & " oder dieses Kommando unterstützt keine " & strParameter.Length - 1 & " Parmater")
            End Select

        Next

        Try
            ' Setting Value throws when the number is outside the control's range, and the empty
            ' Catch then leaves the field unchanged.
            OutletField.Value = OutletId

        Catch ex As Exception
        End Try

        Try
            MandantField.Value = MandantId

        Catch ex As Exception
        End Try

        Try
            ' Reapplies the collected date text to the picker. If StringToDate throws, for example
            ' on "archive", the picker keeps what SetDatePicker set.
            DatePickerFrom.Value = TConvertClass.StringToDate(strFrom)

        Catch ex As Exception

        End Try
        Try
            DatePickerTo.Value = TConvertClass.StringToDate(strTo)

        Catch ex As Exception
        End Try


        ' The window is set to normal state only when no automatic run is pending.
        If Not AutoStartExport Then
            Me.WindowState = FormWindowState.Normal
        End If
        ' Runs SetSelectPath again with the final path, which re-reads that path's outlets.ini.
        SetSelectPath(strPath)
    End Sub

    ''' <summary>
    ''' Runs after the form is visible, so the startup settings appear in the controls first. The
    ''' timer defers a possible autostart to a later tick of the message loop.
    ''' </summary>
    Private Sub MainWindow_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        CheckStartupParmaters()
        AutostartTimer.Start()
    End Sub

    Private Sub AutostartTimer_Tick(sender As Object, e As EventArgs) Handles AutostartTimer.Tick
        ' The timer is stopped first so this runs once. AutoStartExport is cleared so no later
        ' tick can start a second run, and AutoStart = True tells the completion handler to end
        ' the process.
        AutostartTimer.Stop()
        If AutoStartExport Then
            AutoStartExport = False
            AutoStart = True
            BackgroundWorker1.RunWorkerAsync()

        End If
    End Sub

    Private Sub ArchivesOnly_CheckedChanged(sender As Object, e As EventArgs) Handles ArchivesOnly.CheckedChanged
        ' Archive mode does not use the date range, so the pickers are locked while it is checked.
        If (ArchivesOnly.Checked) Then
            DatePickerFrom.Enabled = False
            DatePickerTo.Enabled = False
        Else
            DatePickerFrom.Enabled = True
            DatePickerTo.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the dat-to-Excel dialog on the current data path, but only if the user selected a dat
    ''' file. Prices chooses the price mode.
    ''' </summary>
    Private Sub ShowDatFileToExcel(ByVal Prices As Boolean)
        Dim dat2EXCEL As New DatFileToExcel

        dat2EXCEL.SetPriceMode(Prices)
        dat2EXCEL.SetDatDirectory(SelectPath.Text)

        If dat2EXCEL.SelectDatFile Then
            dat2EXCEL.ShowDialog()
        End If

    End Sub

    Private Sub DatFileToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DatFileToolStripMenuItem.Click

        ShowDatFileToExcel(False)

    End Sub
    Private Sub PricesToExcelToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles PricesToExcelToolStripMenuItem.Click

        ShowDatFileToExcel(True)

    End Sub

    Private Sub ImportDatFileFromGrid(ByVal Prices As Boolean)
        Dim Excel2DAT As New ExcelToDat

        Excel2DAT.SetDatDirectory(SelectPath.Text)

        ' The dialog is shown only if SelectDatFile returns True.
        If Excel2DAT.SelectDatFile Then
            Excel2DAT.ShowDialog()
        End If

    End Sub

    Private Sub DatFileFromGridToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles DatFileFromGridToolStripMenuItem.Click

        ImportDatFileFromGrid(False)
    End Sub

    Private Sub TestToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles TestToolStripMenuItem.Click
        ' Shown modally, so the main window waits until it is closed.
        Dim Screen As New FormatNumberScreen
        Screen.ShowDialog()
    End Sub

    Private Sub SQLServerToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SQLServerToolStripMenuItem.Click
        SetGdpuValue(False)
    End Sub

    Private Sub GDPDUToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles GDPDUToolStripMenuItem.Click

        SetGdpuValue(True)
    End Sub

    Private Sub MainWindow_FormClosing(ByVal sender As System.Object,
    ByVal e As System.Windows.Forms.FormClosingEventArgs) _
 Handles MyBase.FormClosing
        If Not (SpoolerThread Is Nothing) Then
            SpoolerThread.Abort()
            SpoolerThread = Nothing
        End If
        CloseLogFile()
    End Sub


    ''' <summary>
    ''' True only for runs started by the autostart timer. It is read on completion to decide
    ''' between ending the process and re-enabling the window.
    ''' </summary>
    Private Property AutoStart As Boolean = False
    Private Sub BackgroundWorker1_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        Dim strFrom As String = ""
        Dim strTo As String = ""
        Dim DataPath As String = ""
        Dim Mandant, Outlet As Integer
        Dim KeepColumns As Boolean

        ' This runs on the worker thread, so the controls are read on the UI thread. In archive
        ' mode strFrom and strTo stay empty strings when they are passed to the export.
        Me.Invoke(Sub()
                      If Not (ArchivesOnly.Checked) Then
                          strFrom = TConvertClass.DateToStr(DatePickerFrom.Value)
                          strTo = TConvertClass.DateToStr(DatePickerTo.Value)

                      End If
                      DataPath = SelectPath.Text
                      Mandant = MandantField.Value
                      Outlet = OutletField.Value
                      KeepColumns = KeepColumn.Checked
                  End Sub)
        ' Raised from the worker thread. EnableFormMainWindow marshals it to the UI thread.
        EnableWindow(False)

        ' Runs synchronously on the worker thread. When it returns or throws, RunWorkerCompleted
        ' follows.
        TSqlExport.DoExportClass.DoExport(strFrom, strTo, DataPath, Mandant, Outlet, AutoStart, SystemCurrency, KeepColumns, CurrencyFaktor)

    End Sub

    Private Sub BackgroundWorker1_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        ' An error that the export did not catch itself is logged like the export's own.
        If e.Error IsNot Nothing Then
            NLog.LogManager.GetCurrentClassLogger().ErrorException(e.Error.ToString, e.Error)
            AusgabeDebug("Export fehlgeschlagen: " & e.Error.Message)
        End If
        ' An automatic run closes the log and then ends the whole process, so the window is never
        ' re-enabled.
        If (AutoStart = True) Then
            CloseLogFile()
            End
        End If
        ' Manual runs get the panels back; this matches the EnableWindow(False) in DoWork.
        EnableWindow(True)
    End Sub
End Class
