' Tests of SqlExport's Excel windows as MainWindow opens them from its menus: the Excel stand-in
' (stubs/Excel) writes what Excel would show to Book<n>.csv in the working folder. Each test works in
' its own temp folder, which is the working directory while it runs. The windows run on a thread
' of their own; a timer on it answers each dialog the way a user would (file dialogs get the file
' name typed in, message boxes are read and closed), so a test that goes wrong fails instead of
' hanging.
Imports System.Reflection
Imports System.Threading
Imports SqlExport

Public Class ExcelTests
    Inherits TestEnvironment

#Region "Driving the windows"

    ''' <summary>
    ''' Runs start on a new UI thread. Each window that opens on top (apart from message boxes) is
    ''' handed to the next of steps; message boxes are read into the returned list and closed with
    ''' OK. Fails when a step throws, a window opens that no step expects, or the run takes longer
    ''' than a minute.
    ''' </summary>
    Private Shared Function RunUi(start As Action(Of MainWindow), ParamArray steps() As Action(Of Form)) As List(Of String)
        Dim messages As New List(Of String)
        Dim failure As Exception = Nothing
        Dim pending As New Queue(Of Action(Of Form))(steps)
        Dim worker As New Thread(
            Sub()
                Dim handled As New HashSet(Of Form)
                Dim onError As ThreadExceptionEventHandler = Sub(sender, e) If failure Is Nothing Then failure = e.Exception
                AddHandler Application.ThreadException, onError
                Dim main As New MainWindow()
                Using timer As New System.Windows.Forms.Timer With {.Interval = 100}
                    AddHandler timer.Tick,
                        Sub()
                            Dim top = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Visible AndAlso Not f.InvokeRequired)
                            If top Is Nothing Then Return
                            If top.GetType().Name = "MessageBoxForm" Then
                                If handled.Add(top) Then
                                    messages.Add(CStr(top.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(top)))
                                    top.DialogResult = DialogResult.OK
                                End If
                            ElseIf failure IsNot Nothing Then
                                ' Unwinds the windows left open after a failure.
                                top.DialogResult = DialogResult.Cancel
                            ElseIf handled.Add(top) Then
                                ' A dialog shown again (AskTableNameForm is shown twice in a row)
                                ' counts as a new window.
                                AddHandler top.VisibleChanged, Sub() If Not top.Visible Then handled.Remove(top)
                                If pending.Count = 0 Then
                                    failure = New Exception("No step expects the window " & top.GetType().Name & " """ & top.Text & """")
                                    Return
                                End If
                                Dim [step] = pending.Dequeue()
                                ' Posted rather than run here: Mono does not tick a timer again
                                ' while its Tick handler runs, and a step may open further dialogs.
                                top.BeginInvoke(
                                    Sub()
                                        Try
                                            [step](top)
                                        Catch ex As Exception
                                            If failure Is Nothing Then failure = ex
                                        End Try
                                    End Sub)
                            End If
                        End Sub
                    timer.Start()
                    Try
                        start(main)
                    Catch ex As Exception
                        If failure Is Nothing Then failure = ex
                    End Try
                End Using
                main.Dispose()
                RemoveHandler Application.ThreadException, onError
            End Sub)
        worker.IsBackground = True
        worker.SetApartmentState(ApartmentState.STA)
        worker.Start()
        If Not worker.Join(TimeSpan.FromSeconds(60)) Then Assert.Fail("The windows were still open after a minute.")
        If failure IsNot Nothing Then Throw New Exception("UI step failed: " & failure.Message, failure)
        Assert.Empty(pending)
        Return messages
    End Function

    Private Shared Function Find(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Clicks the menu item of the window's menu bar or of the grid's context menu.</summary>
    Private Shared Sub ClickMenu(items As ToolStripItemCollection, name As String)
        MenuItems(items).Single(Function(item) item.Name = name).PerformClick()
    End Sub

    Private Shared Function MenuItems(items As ToolStripItemCollection) As IEnumerable(Of ToolStripItem)
        Return items.OfType(Of ToolStripMenuItem)().SelectMany(Function(item) {item}.Concat(MenuItems(item.DropDownItems)))
    End Function

    Private Shared Sub ClickMainMenu(main As MainWindow, name As String)
        ClickMenu(main.Controls.OfType(Of MenuStrip)().Single().Items, name)
    End Sub

    ''' <summary>What the user does in the file dialog: types the full file name and presses Open.</summary>
    Private Shared Function TypeFileName(fileName As String) As Action(Of Form)
        Return Sub(dialog)
                   Assert.IsAssignableFrom(Of FileDialog)(DialogOwner(dialog))
                   dialog.Controls.OfType(Of ComboBox)().Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                   dialog.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>What the user does in a file dialog to leave it: presses Cancel.</summary>
    Private Shared ReadOnly CancelDialog As Action(Of Form) = Sub(dialog) dialog.CancelButton.PerformClick()

    ''' <summary>What the user does in the folder dialog: selects the folder and presses OK.</summary>
    Private Shared Function PickFolder(folderName As String) As Action(Of Form)
        Return Sub(dialog)
                   CType(DialogOwner(dialog), FolderBrowserDialog).SelectedPath = folderName
                   dialog.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>Mono shows a common dialog in a form that knows its dialog.</summary>
    Private Shared Function DialogOwner(dialog As Form) As CommonDialog
        Return CType(dialog.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog), CommonDialog)
    End Function

    ''' <summary>What the user does in AskTableNameForm: types the text and presses O.K.</summary>
    Private Shared Function Answer(text As String) As Action(Of Form)
        Return Sub(dialog)
                   Assert.IsType(Of AskTableNameForm)(dialog)
                   Find(Of TextBox)(dialog, "TableName").Text = text
                   dialog.AcceptButton.PerformClick()
               End Sub
    End Function

    ''' <summary>Clicks (or double-clicks) a column header with the given key selected in the list.</summary>
    Private Shared Sub ClickHeader(form As Form, column As Integer, key As String, Optional twice As Boolean = False)
        Find(Of ListBox)(form, "DatEntryList").SelectedItem = key
        Dim grid = Find(Of DataGridView)(form, "DataGrid")
        Dim e As New DataGridViewCellMouseEventArgs(column, -1, 5, 5, New MouseEventArgs(MouseButtons.Left, If(twice, 2, 1), 5, 5, 0))
        Dim handler As String = If(twice, "OnColumnHeaderMouseDoubleClick", "OnColumnHeaderMouseClick")
        GetType(DataGridView).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(grid, {e})
    End Sub

    Private Shared Function GridRows(grid As DataGridView) As String()
        Return grid.Rows.Cast(Of DataGridViewRow)().Where(Function(r) Not r.IsNewRow).
            Select(Function(r) String.Join(";", r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) Convert.ToString(c.Value)))).ToArray()
    End Function

    Private Shared Function WorkbookLines() As String()
        Return File.ReadAllLines(Directory.GetFiles(".", "Book*.csv").Single())
    End Function

#End Region

    <Fact>
    Public Sub DatFileToExcel_WritesTheMappedColumnsOfEveryEntry()
        File.WriteAllText("articles.dat", "id=1" & vbTab & "name=Cola" & vbTab & "price=150" & vbLf & "id=2" & vbTab & "name=Wasser" & vbTab & "price=90" & vbLf)

        RunUi(Sub(main) ClickMainMenu(main, "DatFileToolStripMenuItem"),
              TypeFileName(Path.Combine(Folder, "articles.dat")),
              Sub(form)
                  Assert.Equal({"id", "name", "price"}, Find(Of ListBox)(form, "DatEntryList").Items.Cast(Of String)())
                  Find(Of NumericUpDown)(form, "ColumnCounter").Value = 2
                  ClickHeader(form, 0, "name", twice:=True)
                  ClickHeader(form, 1, "id", twice:=True)
                  Find(Of Button)(form, "LoadDat_Btn").PerformClick()
                  Find(Of Button)(form, "Excel_Btn").PerformClick()
                  form.Close()
              End Sub)

        Assert.Equal({"name;id", "Cola;1", "Wasser;2"}, WorkbookLines())
    End Sub

    <Fact>
    Public Sub PricesToExcel_AddsThePluOfEachPriceFile()
        Directory.CreateDirectory("prices")
        File.WriteAllText("prices/P42.1", "id=1" & vbTab & "level=1" & vbTab & "price=1250" & vbLf)
        File.WriteAllText("prices/P7.1", "id=1" & vbTab & "level=1" & vbTab & "price=990" & vbLf & "id=2" & vbTab & "level=2" & vbTab & "price=890" & vbLf)

        RunUi(Sub(main) ClickMainMenu(main, "PricesToExcelToolStripMenuItem"),
              PickFolder(Path.Combine(Folder, "prices")),
              Sub(form)
                  Find(Of NumericUpDown)(form, "ColumnCounter").Value = 3
                  ClickHeader(form, 0, "plu", twice:=True)
                  ClickHeader(form, 1, "level", twice:=True)
                  ClickHeader(form, 2, "price", twice:=True)
                  Find(Of Button)(form, "LoadDat_Btn").PerformClick()
                  Find(Of Button)(form, "Excel_Btn").PerformClick()
                  form.Close()
              End Sub)

        ' The folder is listed in the order the file system gives, so the files' rows are compared
        ' sorted.
        Dim lines = WorkbookLines()
        Assert.Equal("plu;level;price", lines(0))
        Assert.Equal({"42;1;1250", "7;1;990", "7;2;890"}, lines.Skip(1).OrderBy(Function(l) l, StringComparer.Ordinal))
    End Sub

    <Fact>
    Public Sub ExcelToDat_SavesTheDatFileAndItsPriceFiles_AndAsksForAnIdColumn()
        File.WriteAllText("articles.dat", "id=1" & vbTab & "name=Alt" & vbLf)
        Directory.CreateDirectory("prices")
        File.WriteAllText("prices/P8.1", "id=1" & vbTab & "level=1" & vbTab & "price=100" & vbLf)

        Dim messages = RunUi(
            Sub(main) ClickMainMenu(main, "DatFileFromGridToolStripMenuItem"),
            TypeFileName(Path.Combine(Folder, "articles.dat")),
            Sub(form)
                Dim grid = Find(Of DataGridView)(form, "DataGrid")
                Find(Of NumericUpDown)(form, "ColumnCounter").Value = 3
                Find(Of NumericUpDown)(form, "RowCounter").Value = 3
                ClickHeader(form, 0, "id")
                ClickHeader(form, 1, "name")
                ClickHeader(form, 2, "pricelevel_2")
                grid(0, 0).Value = "8" : grid(1, 0).Value = "Wasser" : grid(2, 0).Value = ""
                grid(0, 1).Value = "5" : grid(1, 1).Value = "Cola" : grid(2, 1).Value = "1,50"
                Find(Of Button)(form, "SaveNewDat_Btn").PerformClick()
                ' Clicking the id header again with "id" selected clears it.
                ClickHeader(form, 0, "id")
                Find(Of Button)(form, "SaveNewDat_Btn").PerformClick()
                form.Close()
            End Sub)

        Assert.Equal({"Dat-Datei erfolgreich gespeichert.", "Es muss zumindest eine ID-Spalte vorhanden sein"}, messages)
        Assert.Equal({"id=5" & vbTab & "name=Cola", "id=8" & vbTab & "name=Wasser"}, File.ReadAllLines("articles.dat"))
        ' Item 8 has no price this time, so its old price file is gone.
        Assert.Equal({"P5.1"}, Directory.GetFiles("prices").Select(Function(f) Path.GetFileName(f)))
        Assert.Equal({"id=1" & vbTab & "level=2" & vbTab & "price=150"}, File.ReadAllLines("prices/P5.1"))
    End Sub

    <Fact>
    Public Sub ExcelToDat_ContextMenuFillsReplacesAndDeletesCells()
        File.WriteAllText("articles.dat", "id=1" & vbTab & "name=Alt" & vbLf)
        Dim rows As String() = Nothing

        RunUi(Sub(main) ClickMainMenu(main, "DatFileFromGridToolStripMenuItem"),
              TypeFileName(Path.Combine(Folder, "articles.dat")),
              Sub(form)
                  Dim grid = Find(Of DataGridView)(form, "DataGrid")
                  Dim menu = grid.ContextMenuStrip.Items
                  Find(Of NumericUpDown)(form, "ColumnCounter").Value = 3
                  Find(Of NumericUpDown)(form, "RowCounter").Value = 5
                  ClickHeader(form, 0, "id")
                  grid(0, 0).Value = "1" : grid(0, 1).Value = "" : grid(0, 2).Value = "abc" : grid(0, 3).Value = "4"
                  grid(2, 0).Value = "x"
                  ' Fill the four cells of column 1, then edit them in place.
                  grid.ClearSelection()
                  For row As Integer = 0 To 3 : grid(1, row).Selected = True : Next
                  ClickMenu(menu, "FillCellsWithValueToolStripMenuItem")
                  grid.ClearSelection() : grid(1, 0).Selected = True : grid(1, 1).Selected = True
                  ClickMenu(menu, "RemoveSubstringToolStripMenuItem")
                  For row As Integer = 0 To 3 : grid(1, row).Selected = True : Next
                  ClickMenu(menu, "ReplaceStringToolStripMenuItem")
                  ' An empty cell, such as one of the new-row entry, stays empty when its number is formatted.
                  grid.ClearSelection() : grid(2, 4).Selected = True
                  ClickMenu(menu, "ConvertToNumber_Mnu")
                  ' Rows whose id is empty or not a number go, then the column of the selected cell.
                  ClickMenu(menu, "DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem")
                  grid.ClearSelection() : grid(2, 0).Selected = True
                  ClickMenu(menu, "DeleteSelectedColumnsToolStripMenuItem")
                  rows = GridRows(grid)
                  form.Close()
              End Sub,
              Answer("a-b"),
              Answer("-"), Answer(""),
              Answer("ab"), Answer("X"),
              Sub(screen) Find(Of Button)(screen, "Accept_Btn").PerformClick())

        Assert.Equal({"1;X", "4;a-b"}, rows)
    End Sub

    <Fact>
    Public Sub CancelledDialogs_ChangeNothing()
        File.WriteAllText("articles.dat", "id=1" & vbTab & "name=Alt" & vbLf)
        Dim rows As String() = Nothing

        ' The dat file choice for Excel is cancelled, then the grid's fill value and Excel file.
        Dim messages = RunUi(
            Sub(main)
                ClickMainMenu(main, "DatFileToolStripMenuItem")
                ClickMainMenu(main, "DatFileFromGridToolStripMenuItem")
            End Sub,
            CancelDialog,
            TypeFileName(Path.Combine(Folder, "articles.dat")),
            Sub(form)
                Dim grid = Find(Of DataGridView)(form, "DataGrid")
                Find(Of NumericUpDown)(form, "RowCounter").Value = 2
                grid(0, 0).Value = "7"
                grid.ClearSelection() : grid(0, 0).Selected = True
                ClickMenu(grid.ContextMenuStrip.Items, "FillCellsWithValueToolStripMenuItem")
                Find(Of Button)(form, "ReadExcel_Btn").PerformClick()
                rows = GridRows(grid)
                form.Close()
            End Sub,
            Sub(dialog) dialog.Close(),
            CancelDialog)

        Assert.Empty(messages)
        Assert.Equal({"7"}, rows)
    End Sub

    <Fact>
    Public Sub FormatNumberScreen_PreviewsTheNumberUnderTheWindowsGermanRules()
        Dim seen As New List(Of String)

        RunUi(Sub(main)
                  ' Load runs as when the window is shown; showing it would read the runner's
                  ' command line.
                  main.GetType().GetMethod("OnLoad", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {EventArgs.Empty})
                  ClickMainMenu(main, "TestToolStripMenuItem")
              End Sub,
              Sub(screen)
                  Dim preview = screen.Controls("PreviewWert")
                  seen.Add(preview.Text)
                  screen.Controls("TestWert").Text = "1234,5"
                  screen.Controls("FormatString").Text = "#,##0.000"
                  seen.Add(preview.Text)
                  screen.Controls("TestWert").Text = "abc"
                  seen.Add(preview.Text)
                  Find(Of Button)(screen, "Accept_Btn").PerformClick()
              End Sub)

        Assert.Equal({"123456789,12", "1.234,500", "Zahl oder Konvertierung fehlerhaft"}, seen)
    End Sub

    <Fact>
    Public Sub SelectPath_TakesTheFolderOfTheChosenFileAndItsOutletAndMandant()
        Directory.CreateDirectory("pos/etc")
        File.WriteAllText("pos/etc/outlets.ini", "[settings]" & vbLf & "outlet = 12" & vbLf & "mandant = 3" & vbLf)
        File.WriteAllText("pos/office.exe", "")
        Dim shown As String = Nothing, outlet As Decimal, mandant As Decimal

        RunUi(Sub(main)
                  ' The button is clicked the way the user does; the window itself stays hidden,
                  ' since showing it reads the test runner's command line as its own.
                  main.GetType().GetMethod("SelectPath_Click", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(main, {main, EventArgs.Empty})
                  shown = Find(Of Button)(main, "SelectPath").Text
                  outlet = Find(Of NumericUpDown)(main, "OutletField").Value
                  mandant = Find(Of NumericUpDown)(main, "MandantField").Value
              End Sub,
              TypeFileName(Path.Combine(Folder, "pos", "office.exe")))

        Assert.Equal(Path.Combine(Folder, "pos"), shown)
        Assert.Equal(12D, outlet)
        Assert.Equal(3D, mandant)
    End Sub

End Class
