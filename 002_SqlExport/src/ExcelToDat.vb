' Maps spreadsheet columns onto the fields of a .dat file, then writes the grid back out as that
' file plus one price file per item. A .dat file is chosen first, and its field names fill
' DatEntryList; for a file named articles, pricelevel_1 to pricelevel_20 are added. An Excel sheet
' is then read through OleDb into the editable DataGrid. A first-row cell that matches a field
' name sets that column's header, and clicking a header assigns or clears the name selected in the
' list. Context-menu handlers edit cells, rows and columns in place. Saving keys each grid row by
' the positive integer in the column headed "id", overwrites the chosen .dat file and, when
' pricelevel_ columns were saved, rebuilds the prices folder beside it.
Imports System.Data.OleDb
Imports ClassLibrary
Imports NLog

Public Class ExcelToDat
    ''' <summary>
    ''' Loader and writer for the .dat format. The same instance saves the main file and then each
    ''' price file in turn, so afterwards it holds the last content saved.
    ''' </summary>
    Dim Dat As New TDatFile
    ''' <summary>
    ''' Maps line number to field name to value. After loading it only supplies the field list.
    ''' Saving clears it, refills it from the grid keyed by each row's id, then reuses it as the
    ''' buffer for every price file.
    ''' </summary>
    Dim DatContent As New TDynamicDictionary(Of Integer, Dictionary(Of String, String))
    ''' <summary>
    ''' Maps item id to price level to price text. It is filled only from columns headed
    ''' pricelevel_N, and the level key is the number after that prefix.
    ''' </summary>
    Dim PriceContent As New TDynamicDictionary(Of Integer, Dictionary(Of Integer, String))
    ''' <summary>
    ''' Kept apart from the dialog because OpenFileDialog is shared with the Excel pick, whose
    ''' FileName replaces the .dat path. Saving writes back to this path.
    ''' </summary>
    Dim DatFileName As String
    ''' <summary>
    ''' Compared case-insensitively with "articles" to decide whether price-level names are offered.
    ''' </summary>
    Dim DatFileNameOnly As String

    ''' <summary>
    ''' Resets the grid to an empty, editable single-column state after a .dat file is chosen. Any
    ''' failure is only shown in a message box.
    ''' </summary>
    Private Sub ShowGrid()
        Try
            DataGrid.Rows.Clear()
            DataGrid.ColumnCount = 1
            DataGrid.Rows(0).Selected = True
            DataGrid.EditMode = DataGridViewEditMode.EditOnEnter
            DataGrid.ReadOnly = False
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Returns True only when a file is chosen and loaded. Cancel returns False; an exception is
    ''' logged and falls through to return the still-False flag.
    ''' </summary>
    Public Function SelectDatFile() As Boolean
        Dim ParseOK As Boolean = False
        Try
            OpenFileDialog.Filter = "dat files (*.dat)|*.dat|all files (*.*)|*.*"
            OpenFileDialog.FilterIndex = 1
            OpenFileDialog.RestoreDirectory = False
            OpenFileDialog.Multiselect = False
            OpenFileDialog.CheckPathExists = True
            OpenFileDialog.CheckFileExists = True
            OpenFileDialog.DereferenceLinks = False
            If OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Me.Text = "Grid -> " & OpenFileDialog.FileName
                Dat.Load(OpenFileDialog.FileName)
                DatContent = Dat.GetDatContent
                DatFileName = OpenFileDialog.FileName
                DatFileNameOnly = IO.Path.GetFileNameWithoutExtension(DatFileName)
                ' ShowDatContent reads DatFileNameOnly, so it has to run after the assignments
                ' above; otherwise the articles check would see the previous file's name.
                ShowDatContent()
                ShowGrid()
                Return True
            Else
                Return False
            End If
        Catch Ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("Fehler bei SelectDatFile" & Ex.Message, Ex)
            MainWindow.AusgabeDebug("Fehler bei SelectDatFile" & Ex.Message)
        End Try
        Return ParseOK
    End Function

    ''' <summary>
    ''' Returns True when a file was chosen with OK, False on cancel or when an exception is
    ''' logged.
    ''' </summary>
    Public Function SelectExcelFile() As Boolean
        Dim ParseOK As Boolean = False
        Try
            ' Filter and title are set on every call because the dialog is the same instance
            ' SelectDatFile configures for .dat files.
            OpenFileDialog.Title = "Import Excel file name"
            OpenFileDialog.Filter = "File (*.xls)|*.xls|All files (*.*)|*.*"
            OpenFileDialog.FilterIndex = 1
            OpenFileDialog.RestoreDirectory = False
            OpenFileDialog.Multiselect = False
            OpenFileDialog.CheckPathExists = True
            OpenFileDialog.CheckFileExists = True
            OpenFileDialog.DereferenceLinks = False
            ParseOK = (OpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK)
        Catch Ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("Fehler bei SelectExcelFile" & Ex.Message, Ex)
            MainWindow.AusgabeDebug("Fehler bei SelectExcelFile" & Ex.Message)
        End Try
        Return ParseOK
    End Function



    ''' <summary>
    ''' Points the shared file dialog at a folder and empties its file-name box, so the next .dat or
    ''' Excel pick starts there with nothing preselected.
    ''' </summary>
    Public Sub SetDatDirectory(ByVal Path As String)
        OpenFileDialog.InitialDirectory = Path
        OpenFileDialog.FileName = ""
    End Sub

    ''' <summary>
    ''' Collects each distinct field name in the order it first appears across all loaded lines; for
    ''' example, lines {id,name} and {id,price} give id, name, price. ColumnNames mirrors the list
    ''' to test for duplicates.
    ''' </summary>
    Private Sub ShowDatContent()
        Dim Line As KeyValuePair(Of Integer, Dictionary(Of String, String))
        Dim Element As KeyValuePair(Of String, String)
        Dim Key As String
        Dim ColumnNames As New List(Of String)
        ColumnNames.Clear()
        DatEntryList.Items.Clear()
        For Each Line In DatContent
            For Each Element In Line.Value
                Key = Element.Key
                If ColumnNames.Contains(Key) = False Then
                    ColumnNames.Add(Key)
                    DatEntryList.Items.Add(Key)
                End If
            Next
        Next

        ' For a file named articles in any case, such as Articles.dat, twenty extra names from
        ' pricelevel_1 to pricelevel_20 are offered. Columns given these names are saved to price
        ' files, not to the .dat file.
        If DatFileNameOnly.ToLower = "articles" Then
            For Index As Integer = 1 To 20
                Key = "pricelevel_" & Index
                DatEntryList.Items.Add(Key)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Compares a cell's text with every field name, ignoring case. On the first match, the column
    ''' gets the list's own spelling as its header, so "ID" becomes "id" when the list holds "id".
    ''' With no match the header is left as it is.
    ''' </summary>
    Private Sub CheckColumnName(ByVal ColumnIndex As Integer, ByVal ColumnValue As String)
        Dim ColumnFound As Boolean = False

        For Each Entry As String In DatEntryList.Items
            If Entry.ToLower = ColumnValue.ToLower Then
                DataGrid.Columns(ColumnIndex).HeaderText() = Entry
                Exit Sub
            End If
        Next

    End Sub

    Private Sub ReadExcel()
        Dim ExcelConnection As OleDbConnection = Nothing
        Dim TableName As String
        Dim Row, Column As Integer
        Dim ExcelFilePath As String
        Try
            ' A cancelled or failed file selection ends the import.
            If SelectExcelFile() = False Then Exit Sub

            ExcelFilePath = OpenFileDialog.FileName
            ' HDR=No makes the sheet's first row an ordinary data row, so it lands in grid row 0
            ' and can be matched against field names. IMEX=1 asks Jet to read mixed-type columns
            ' as text.
            ExcelConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0; Data Source='" & ExcelFilePath & " '; Extended Properties='Excel 8.0; HDR=No; IMEX=1;'")
            ExcelConnection.Open()

            Dim SchemaTbl As DataTable = ExcelConnection.GetSchema("TABLES")
            Dim ExcelSheets As New List(Of String)
            ExcelSheets.Clear()
            For Each excelsheet As DataRow In SchemaTbl.Rows
                ' Column 2 of the TABLES schema is TABLE_NAME, the name later used in the select
                ' statement.
                Dim SheetName As String = excelsheet(2).ToString
                ExcelSheets.Add(SheetName)
            Next
            ' The connection stays closed while the user picks a sheet. The data adapter's Fill
            ' opens it again and closes it when done.
            ExcelConnection.Close()

            If ExcelSheets.Count < 1 Then Exit Sub
            Using SelectExcelSheetForm As New SelectExcelSheet
                SelectExcelSheetForm.SetList(ExcelSheets)
                ' OK with a non-empty sheet name leaves this loop; a closed dialog ends the import.
                Do
                    If SelectExcelSheetForm.ShowDialog() = Windows.Forms.DialogResult.OK Then
                        TableName = SelectExcelSheetForm.DataSheets.Items(SelectExcelSheetForm.DataSheets.SelectedIndex).ToString
                        If TableName.Length > 0 Then Exit Do
                    Else
                        Exit Sub
                    End If
                Loop
            End Using

            ' A closing bracket in the sheet name is doubled so the name stays inside the
            ' bracket-quoted identifier.
            Dim cmd As New OleDbDataAdapter("select * from [" & TableName.Replace("]", "]]") & "]", ExcelConnection)
            Dim dts As New DataSet
            cmd.Fill(dts, "Table")

            ' Column and row counts come from the sheet and replace whatever the grid held.
            ' Sorting is turned off so rows stay in sheet order.
            DataGrid.ColumnCount = dts.Tables(0).Columns.Count
            Column = 0
            While Column < DataGrid.ColumnCount
                DataGrid.Columns(Column).SortMode = DataGridViewColumnSortMode.NotSortable
                DataGrid.Columns(Column).AutoSizeMode = DataGridViewAutoSizeColumnMode.DisplayedCells
                Column += 1
            End While

            DataGrid.RowCount = dts.Tables(0).Rows.Count
            Row = 0
            While Row < DataGrid.RowCount
                Column = 0
                While Column < DataGrid.ColumnCount
                    ' Only the first sheet row is offered to CheckColumnName. A line break inside
                    ' a cell becomes "|", so a two-line cell Art/Nr is stored and matched as
                    ' "Art|Nr" and each value stays on one line.
                    If Row = 0 Then CheckColumnName(Column, dts.Tables(0).Rows(Row)(Column).ToString.Replace(vbCrLf, "|"))
                    DataGrid(Column, Row).Value = dts.Tables(0).Rows(Row)(Column).ToString.Replace(vbCrLf, "|")
                    Column += 1
                End While
                Row += 1
            End While
            ' Setting the counters fires their ValueChanged handlers, which find the grid already
            ' at these counts and change nothing.
            RowCounter.Value = DataGrid.RowCount
            ColumnCounter.Value = DataGrid.ColumnCount
        Catch ex As Exception
            MsgBox("Fehler beim öffnen von:" & OpenFileDialog.FileName & vbCrLf & ex.Message)
            NLog.LogManager.GetCurrentClassLogger.ErrorException("Fehler beim öffnen von:" & OpenFileDialog.FileName & vbCrLf & ex.Message, ex)
            MainWindow.AusgabeDebug("Fehler beim öffnen von:" & OpenFileDialog.FileName & vbCrLf & ex.Message)
        End Try
        ' Closing an already closed connection does nothing, so this runs safely whether or not
        ' Fill or an exception left it open.
        If ExcelConnection IsNot Nothing Then ExcelConnection.Close()

    End Sub

    ''' <summary>
    ''' Grows the grid to the counter value by appending rows. It shrinks the grid by removing the
    ''' second-to-last row on each pass, so the last row is kept; going from 10 rows to 8 removes
    ''' index 8 and then index 7.
    ''' </summary>
    Private Sub RowCounter_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RowCounter.ValueChanged
        Try
            If DataGrid.Rows.Count() < RowCounter.Value Then
                While DataGrid.Rows.Count() < RowCounter.Value : DataGrid.Rows.Add()
                End While
            End If
            If DataGrid.Rows.Count() > RowCounter.Value Then
                While DataGrid.Rows.Count() > RowCounter.Value : DataGrid.Rows.RemoveAt(DataGrid.RowCount - 2)
                End While
            End If
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException(ex.Message, ex)
            MainWindow.AusgabeDebug(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works like the row counter: new columns get an empty name and header, and each removal takes
    ''' the second-to-last column, so the last column survives.
    ''' </summary>
    Private Sub ColumnCounter_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ColumnCounter.ValueChanged
        Try
            If DataGrid.Columns.Count() < ColumnCounter.Value Then
                While DataGrid.Columns.Count() < ColumnCounter.Value : DataGrid.Columns.Add("", "")
                End While
            End If
            If DataGrid.Columns.Count() > ColumnCounter.Value Then
                While DataGrid.Columns.Count() > ColumnCounter.Value : DataGrid.Columns.RemoveAt(DataGrid.Columns.Count - 2)
                End While
            End If
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException(ex.Message, ex)
            MainWindow.AusgabeDebug(ex.Message)
        End Try
    End Sub

    Private Sub ReadExcel_Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ReadExcel_Btn.Click
        ReadExcel()
    End Sub

    ''' <summary>
    ''' Returns the index of the first column whose header is exactly "id" (case-sensitive), or -1
    ''' when there is none. Setting Index past the end stops the For loop right after the match.
    ''' </summary>
    Private Function IDIndex() As Integer
        Dim Index As Integer
        IDIndex = -1
        For Index = 0 To DataGrid.ColumnCount - 1
            If DataGrid.Columns(Index).HeaderText = "id" Then
                IDIndex = Index
                Index = DataGrid.ColumnCount
            End If
        Next
    End Function

    ''' <summary>
    ''' Deletes every row whose id cell is not a positive whole number by selecting that cell and
    ''' passing the selection to DeleteAllSelectedRows.
    ''' </summary>
    Private Sub CleanUp()
        Dim MyField As String
        Dim MyRowIndex As Long
        Dim ColIndex As Integer
        Try
            'suche Colindex
            ColIndex = IDIndex()
            If ColIndex < 0 Then
                MsgBox("Sie müssen mit Doppelklick eine Spalte mit ID kennzeichnen.")
                Exit Sub
            End If
            ' The selection is cleared first so that only rows marked here are deleted, not cells
            ' the user had selected.
            DataGrid.ClearSelection()
            For Each Row As DataGridViewRow In DataGrid.Rows
                MyRowIndex = 0
                Try
                    MyField = Row.Cells(ColIndex).Value
                    ' A cell that is empty or does not convert leaves MyRowIndex at 0. So "abc",
                    ' "" and "-3" all mark the row for deletion, while "17" keeps it.
                    MyRowIndex = CInt(MyField)
                Catch ex As Exception

                End Try
                If MyRowIndex <= 0 Then Row.Cells(ColIndex).Selected = True
            Next
            DeleteAllSelectedRows()
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    Private Sub ExcelToDat_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DataGrid.ContextMenuStrip = MyContextMenu
    End Sub

    ''' <summary>
    ''' Reuses the table-name prompt to ask for a single value and writes it into every selected
    ''' cell. Cancel leaves the cells unchanged.
    ''' </summary>
    Private Sub FillCells_Mnu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FillCellsWithValueToolStripMenuItem.Click
        Dim Screen As New AskTableNameForm
        Dim SelectedCells As DataGridViewSelectedCellCollection
        Dim SelectedCell As DataGridViewCell

        SelectedCells = DataGrid.SelectedCells
        If SelectedCells.Count > 0 Then
            Screen.Text = "Bitte geben sie den Fill-Wert ein"
            Screen.Label1.Text = "Dieser Wert kommt jede selektierte Zelle"
            If Screen.ShowDialog() = Windows.Forms.DialogResult.OK Then
                For Each SelectedCell In SelectedCells
                    SelectedCell.Value = Screen.GetTableName
                Next
            End If
            Screen.Dispose()
        Else
            MsgBox("Keine Zellen markiert")
        End If

    End Sub

    ''' <summary>
    ''' Replaces the selection with the whole row of the current cell. Nothing happens when no cell
    ''' is current.
    ''' </summary>
    Private Sub SelectCompleteRow_Mnu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectOneRowToolStripMenuItem.Click
        Dim MyCurrentCell As DataGridViewCell = DataGrid.CurrentCell
        If MyCurrentCell IsNot Nothing Then
            Dim MyRowIndex As Integer = MyCurrentCell.RowIndex
            DataGrid.ClearSelection()
            DataGrid.Rows(MyRowIndex).Selected = True
        End If
    End Sub

    Private Sub Cleanup_Mnu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteAllRowsWithEmptyOrNonNumericIDFieldToolStripMenuItem.Click
        CleanUp()
    End Sub

    Private Sub DeselectAllCells_Mnu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeselectAllCellsToolStripMenuItem.Click
        DataGrid.ClearSelection()
    End Sub

    ''' <summary>
    ''' Selects every cell of the current cell's column one by one, including the last row.
    ''' </summary>
    Private Sub SelectColumn_Mnu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectOneColumneToolStripMenuItem.Click
        Dim MyCurrentCell As DataGridViewCell = DataGrid.CurrentCell
        If MyCurrentCell IsNot Nothing Then
            Dim MyColIndex As Integer = MyCurrentCell.ColumnIndex
            DataGrid.ClearSelection()
            For Idx As Integer = 0 To DataGrid.Rows.Count - 1
                DataGrid(MyColIndex, Idx).Selected = True
            Next
        End If

    End Sub

    ''' <summary>
    ''' Gathers the distinct row indexes of all selected cells in a SortedList, then removes them
    ''' from the highest index down. Each removal therefore leaves the smaller indexes still to be
    ''' removed in place: selected rows 2 and 5 go as 5, then 2. A row that cannot be removed is
    ''' skipped.
    ''' </summary>
    Private Sub DeleteAllSelectedRows()
        Dim Row As DataGridViewCell
        Dim SelectedRowCount As Integer
        Dim RowNr As Integer
        Dim AllSelectedRowsSorted As New SortedList
        Dim SelectedCells As DataGridViewSelectedCellCollection = DataGrid.SelectedCells

        For Each Row In SelectedCells
            SelectedRowCount = Row.RowIndex
            If AllSelectedRowsSorted.Contains(SelectedRowCount) = False Then
                AllSelectedRowsSorted.Add(SelectedRowCount, SelectedRowCount)
            End If
        Next
        For SelectedRowCount = AllSelectedRowsSorted.Count - 1 To 0 Step -1
            RowNr = AllSelectedRowsSorted.GetKey(SelectedRowCount)
            Try
                DataGrid.Rows().RemoveAt(RowNr)
            Catch ex As Exception

            End Try
        Next
    End Sub

    Private Sub DeleteRow_Mnu_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteSelectedRowsToolStripMenuItem.Click
        DeleteAllSelectedRows()
    End Sub

    ''' <summary>
    ''' Works like row deletion, highest column index first. Here a failing removal is not caught,
    ''' so it ends the handler and the remaining columns are kept.
    ''' </summary>
    Private Sub DeleteColumn_Mnu_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DeleteSelectedColumnsToolStripMenuItem.Click
        Dim Col As DataGridViewCell
        Dim SelectedColCount As Integer
        Dim ColNr As Integer
        Dim AllSelectedColsSorted As New SortedList
        Dim SelectedCells As DataGridViewSelectedCellCollection = DataGrid.SelectedCells
        For Each Col In SelectedCells
            SelectedColCount = Col.ColumnIndex
            If AllSelectedColsSorted.Contains(SelectedColCount) = False Then
                AllSelectedColsSorted.Add(SelectedColCount, SelectedColCount)
            End If
        Next
        For SelectedColCount = AllSelectedColsSorted.Count - 1 To 0 Step -1
            ColNr = AllSelectedColsSorted.GetKey(SelectedColCount)
            DataGrid.Columns().RemoveAt(ColNr)
        Next
    End Sub

    ''' <summary>
    ''' Needs more than one column, more than one row and a column headed "id". Rows whose id is not
    ''' a positive integer are left out, such as the sheet's header row still sitting in grid row 0.
    ''' </summary>
    Private Sub SaveNewDat_Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveNewDat_Btn.Click
        Dim IDText As String
        Dim S_NewID As Integer
        Dim NewPriceFileName As String
        Dim IDIdx As Integer
        Dim DatFieldName As String
        Dim ItemID As Integer
        Dim PriceLevel As Integer
        Dim DatFieldValue As String
        Dim DatLineNr As Integer
        Dim NewEntry As Boolean
        Dim LineCount As Integer
        Dim PriceIsEmpty As Boolean

        If (DataGrid.ColumnCount > 1) And (DataGrid.RowCount > 1) Then
            IDIdx = IDIndex()
            If IDIdx >= 0 Then

                ' The loaded content is discarded, so the .dat file is written solely from the
                ' grid.
                DatContent.Clear()
                PriceContent.Clear()

                For Each Row As DataGridViewRow In DataGrid.Rows
                    S_NewID = 0
                    Try
                        IDText = DataGrid(IDIdx, Row.Index).Value.ToString
                        S_NewID = CInt(IDText)
                    Catch ex As Exception

                    End Try
                    If S_NewID > 0 Then
                        ' The id becomes the line key. Two rows with the same id merge into one
                        ' line, and the later row's value wins for each field.
                        DatLineNr = S_NewID
                        For Each DatColumn As DataGridViewColumn In DataGrid.Columns
                            DatFieldName = DatColumn.HeaderText
                            ' Columns without a header are not saved.
                            If DatFieldName.Length > 0 Then
                                If DatFieldName.StartsWith("pricelevel_") Then
                                    ' "pricelevel_" is 11 characters, so the text from position 12
                                    ' is the level number; "pricelevel_7" gives level 7.
                                    PriceLevel = Mid(DatFieldName, 12)
                                    DatFieldValue = ""
                                    Try
                                        ' Dots and commas are stripped, so "1.234,50" is stored as
                                        ' "123450" and "12,5" as "125". An empty cell stays "".
                                        DatFieldValue = DataGrid(DatColumn.Index, Row.Index).Value.ToString.Replace(".", "").Replace(",", "")
                                    Catch ex As Exception
                                    End Try
                                    If Not PriceContent(DatLineNr).ContainsKey(PriceLevel) Then
                                        PriceContent(DatLineNr).Add(PriceLevel, DatFieldValue)
                                    Else
                                        PriceContent(DatLineNr).Item(PriceLevel) = DatFieldValue
                                    End If
                                Else
                                    DatFieldValue = ""
                                    Try
                                        DatFieldValue = DataGrid(DatColumn.Index, Row.Index).Value.ToString
                                    Catch ex As Exception
                                    End Try
                                    DatContent(DatLineNr)(DatColumn.HeaderText) = DatFieldValue
                                End If
                            End If
                        Next
                    End If
                Next
                Dat.SetDatContent(DatContent)
                ' The chosen .dat file is overwritten with every positive-id row, each holding all
                ' headed non-price columns, "id" included.
                Dat.Save(DatFileName)

                ' Price files are written only when a saved row had a pricelevel_ column.
                If PriceContent.Count > 0 Then
                    NewPriceFileName = IO.Path.GetDirectoryName(DatFileName) & "\prices"
                    Try
                        IO.Directory.CreateDirectory(NewPriceFileName)
                    Catch ex As Exception
                    End Try
                    Try
                        ' Every existing P*.1 file is removed first, so an item without prices in
                        ' this save leaves no old file behind. Failures to create the folder or
                        ' delete a file are ignored.
                        For Each filePath As String In IO.Directory.GetFiles(NewPriceFileName, "P*.1")
                            Try
                                IO.File.Delete(filePath)
                            Catch Ex As Exception

                            End Try
                        Next
                    Catch ex As Exception

                    End Try


                    ' Each item gets prices\P<id>.1 with one line per non-empty level, numbered
                    ' from 1. Item 42 with level 1 "1250", level 2 "" and level 3 "990" gets two
                    ' lines, id 1 and id 2, holding levels 1 and 3. An item whose levels are all
                    ' empty gets no file.
                    For Each ItemID In PriceContent.Keys
                        LineCount = 1
                        ' DatContent is reused as the buffer for each file, so after saving it
                        ' holds the last item's price lines rather than the article data.
                        DatContent.Clear()
                        PriceIsEmpty = True
                        For Each PriceLevel In PriceContent(ItemID).Keys
                            If PriceContent(ItemID).Item(PriceLevel).Length > 0 Then
                                DatContent(LineCount).Add("id", LineCount)
                                DatContent(LineCount).Add("level", PriceLevel)
                                DatContent(LineCount).Add("price", PriceContent(ItemID).Item(PriceLevel))
                                PriceIsEmpty = False
                                LineCount += 1
                            End If
                        Next
                        If PriceIsEmpty = False Then
                            Dat.SetDatContent(DatContent)
                            Dat.Save(NewPriceFileName & "\P" & ItemID & ".1")
                        End If
                    Next
                End If
                MsgBox("Dat-Datei erfolgreich gespeichert.")
            Else
                MsgBox("Es muss zumindest eine ID-Spalte vorhanden sein")
            End If
        Else
            MsgBox("Ein leeres Grid kann nicht abgespeichert werden")
        End If
    End Sub

    ''' <summary>
    ''' Clicking a header assigns the name selected in DatEntryList to that column. Clicking again
    ''' with the same name selected clears the header, so the column is no longer saved.
    ''' </summary>
    Private Sub DataGrid_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGrid.ColumnHeaderMouseClick
        Dim ColIdx As Integer = e.ColumnIndex
        Dim HeaderSelected As String = DatEntryList.SelectedItem
        If HeaderSelected = DataGrid.Columns(ColIdx).HeaderText Then
            DataGrid.Columns(ColIdx).HeaderText = ""
        Else
            DataGrid.Columns(ColIdx).HeaderText = HeaderSelected
        End If
    End Sub

    Private Sub DataGrid_ColumnHeaderMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGrid.ColumnHeaderMouseDoubleClick
    End Sub

    ''' <summary>
    ''' Replaces every occurrence of the first entered text inside each selected cell with the
    ''' second; replacing "-" with "" turns "12-34" into "1234". An empty cell is treated as "". An
    ''' empty search text makes String.Replace throw, and the error is shown in the message box.
    ''' </summary>
    Private Sub RemoveSubString()
        Dim SelectedCell As DataGridViewCell
        Dim SelectedCells As DataGridViewSelectedCellCollection
        Dim Value, NewValue As String
        Dim Screen As New AskTableNameForm
        Dim OldValue As String

        Try
            SelectedCells = DataGrid.SelectedCells
            If SelectedCells.Count > 0 Then
                Screen.Text = "Welchen Substring Replacen"
                Screen.Label1.Text = "Welchen Substring Replacen"
                ' The same dialog is shown twice, so the first answer must be read before it is
                ' shown again. Closing either one changes nothing.
                If Screen.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
                OldValue = Screen.TableName.Text
                Screen.Text = "Durch welchen String ersetzen"
                Screen.Label1.Text = "Durch welchen String ersetzen"
                If Screen.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
                NewValue = Screen.TableName.Text
                For Each SelectedCell In SelectedCells
                    Value = ""
                    Try
                        Value = SelectedCell.Value.ToString
                    Catch ex As Exception
                    End Try
                    Value = Value.Replace(OldValue, NewValue)
                    SelectedCell.Value = Value
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Screen.Dispose()
        End Try
    End Sub

    Private Sub RemoveSubstringToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles RemoveSubstringToolStripMenuItem.Click
        RemoveSubString()
    End Sub

    ''' <summary>
    ''' Unlike RemoveSubString, this changes only a cell whose whole text equals the search text
    ''' (case-sensitive). With "x" replaced by "y", a cell "x" becomes "y" but "xx" stays.
    ''' </summary>
    Private Sub ReplaceString()

        Dim SelectedCell As DataGridViewCell
        Dim SelectedCells As DataGridViewSelectedCellCollection
        Dim Value, NewValue As String
        Dim Screen As New AskTableNameForm
        Dim OldValue As String

        Try
            SelectedCells = DataGrid.SelectedCells
            If SelectedCells.Count > 0 Then
                Screen.Text = "Welchen String Replacen"
                Screen.Label1.Text = "Welchen String Replacen"
                If Screen.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
                OldValue = Screen.TableName.Text
                Screen.Text = "Durch welchen String ersetzen"
                Screen.Label1.Text = "Durch welchen String ersetzen"
                If Screen.ShowDialog() <> Windows.Forms.DialogResult.OK Then Exit Sub
                NewValue = Screen.TableName.Text
                For Each SelectedCell In SelectedCells
                    Value = ""
                    Try
                        Value = SelectedCell.Value.ToString
                    Catch ex As Exception
                    End Try
                    If Value = OldValue Then
                        Value = Value.Replace(OldValue, NewValue)
                        SelectedCell.Value = Value
                    End If
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            Screen.Dispose()
        End Try

    End Sub

    Private Sub ReplaceStringToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ReplaceStringToolStripMenuItem.Click
        ReplaceString()
    End Sub

    ''' <summary>
    ''' Rewrites each selected cell as the number CDbl reads from it under the current culture.
    ''' Empty or unparsable cells become "0".
    ''' </summary>
    Private Sub ConvertToNumber()
        Dim SelectedCell As DataGridViewCell
        Dim SelectedCells As DataGridViewSelectedCellCollection
        Dim Value As Double

        Try
            SelectedCells = DataGrid.SelectedCells
            If SelectedCells.Count > 0 Then
                For Each SelectedCell In SelectedCells
                    Value = 0
                    Try
                        Value = CDbl(SelectedCell.Value.ToString)
                    Catch ex As Exception
                    End Try
                    SelectedCell.Value = CStr(Value)
                Next
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub ConvertToNumber_Mnu_Click(sender As System.Object, e As System.EventArgs) Handles ConvertToNumber_Mnu.Click
        Dim SelectedCell As DataGridViewCell
        Dim SelectedCells As DataGridViewSelectedCellCollection
        Dim Screen As New FormatNumberScreen
        ' The format dialog runs before the selection is read, so cancelling leaves every cell
        ' unchanged. The conversion itself is done by the dialog's ParseText.
        If Screen.ShowDialog = Windows.Forms.DialogResult.OK Then
            SelectedCells = DataGrid.SelectedCells
            If SelectedCells.Count > 0 Then
                For Each SelectedCell In SelectedCells
                    ' An empty cell, such as one of the new-row entry, holds Nothing and stays empty.
                    SelectedCell.Value = Screen.ParseText(Convert.ToString(SelectedCell.Value))
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Widens the selection to whole rows. Row indexes are gathered before ClearSelection, then
    ''' each of those rows is selected.
    ''' </summary>
    Private Sub SelectWholeRowToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectWholeRowToolStripMenuItem.Click
        Dim Row As DataGridViewCell
        Dim SelectedRowCount As Integer
        Dim RowNr As Integer
        Dim AllSelectedRowsSorted As New SortedList
        Dim SelectedCells As DataGridViewSelectedCellCollection = DataGrid.SelectedCells

        For Each Row In SelectedCells
            SelectedRowCount = Row.RowIndex
            If AllSelectedRowsSorted.Contains(SelectedRowCount) = False Then
                AllSelectedRowsSorted.Add(SelectedRowCount, SelectedRowCount)
            End If
        Next
        DataGrid.ClearSelection()
        For SelectedRowCount = AllSelectedRowsSorted.Count - 1 To 0 Step -1
            RowNr = AllSelectedRowsSorted.GetKey(SelectedRowCount)
            DataGrid.Rows(RowNr).Selected = True
        Next
    End Sub

    ''' <summary>
    ''' Widens the selection to whole columns by selecting every cell in each column that held a
    ''' selected cell.
    ''' </summary>
    Private Sub SelectWholeColumneToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectWholeColumneToolStripMenuItem.Click
        Dim Col As DataGridViewCell
        Dim SelectedColCount As Integer
        Dim ColNr As Integer
        Dim RowIdx As Integer
        Dim AllSelectedColsSorted As New SortedList
        Dim SelectedCells As DataGridViewSelectedCellCollection = DataGrid.SelectedCells
        For Each Col In SelectedCells
            SelectedColCount = Col.ColumnIndex
            If AllSelectedColsSorted.Contains(SelectedColCount) = False Then
                AllSelectedColsSorted.Add(SelectedColCount, SelectedColCount)
            End If
        Next
        DataGrid.ClearSelection()
        For SelectedColCount = AllSelectedColsSorted.Count - 1 To 0 Step -1
            ColNr = AllSelectedColsSorted.GetKey(SelectedColCount)
            RowIdx = 0
            While RowIdx < DataGrid.Rows.Count
                DataGrid(ColNr, RowIdx).Selected = True
                RowIdx += 1
            End While
        Next

    End Sub

End Class
