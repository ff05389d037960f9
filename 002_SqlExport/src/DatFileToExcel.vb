Imports ClassLibrary

Imports System.IO
Imports System.Runtime.InteropServices
Imports Excel = Microsoft.Office.Interop.Excel

''' <summary>
''' Keeps the form in one of two modes: one data file, or a folder of price files where every file
''' adds a plu column. Call SetPriceMode before SelectDatFile.
''' </summary>
Public Class DatFileToExcel

#Region "Variables"

    Private m_PriceMode As Boolean = False
    Private Dat As New TDatFile()
    Private DatContent As New TDynamicDictionary(Of Integer, Dictionary(Of String, String))
    ''' <summary>
    ''' Mirrors the items in DatEntryList so each key is listed only once, even across several
    ''' files.
    ''' </summary>
    Private KeyList As New List(Of String)
    Private FileNames() As String

#End Region

    ''' <summary>
    ''' Only adds keys not listed yet, so callers must clear KeyList and DatEntryList to start a
    ''' fresh list.
    ''' </summary>
    Private Sub ShowDatContent()

        Dim IDEntry As KeyValuePair(Of Integer, Dictionary(Of String, String))
        Dim DictEntry As KeyValuePair(Of String, String)
        Dim sKey As String
        Dim sVal As String

        'Alle Einträge durchlaufen und wieder einfügen ...
        For Each IDEntry In DatContent

            For Each DictEntry In IDEntry.Value

                sKey = DictEntry.Key
                sVal = DictEntry.Value

                'Eintrag nur einmal anzeigen
                If (Not KeyList.Contains(sKey)) Then
                    KeyList.Add(sKey)
                    'Selection Liste 
                    DatEntryList.Items.Add(sKey)
                End If
            Next
        Next

    End Sub

    'Grid leeren
    Private Sub ShowGrid()

        Try

            DataGrid.Rows.Clear()

            ' Dropping to one column also drops every header mapped by double-click, so mappings
            ' are lost on each file selection. The counter follows the grid.
            DataGrid.ColumnCount = 1
            ColumnCounter.Value = 1
            DataGrid.Rows(0).Selected = True

            ' Cells are only written by code; the user cannot edit values before export.
            DataGrid.EditMode = DataGridViewEditMode.EditProgrammatically
            DataGrid.ReadOnly = True

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    'Preismodus einstellen
    Public Sub SetPriceMode(ByVal val As Boolean)

        m_PriceMode = val

    End Sub

    'DatFile auswaehlen
    Public Function SelectDatFile() As Boolean

        ' Stays False when a dialog is cancelled or an exception is logged.
        SelectDatFile = False

        Try

            If (m_PriceMode = True) Then

                If FolderBrowserDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

                    Dim sPath As String = FolderBrowserDialog.SelectedPath

                    'Hier die Dateien die da vorhanden sind einlesen
                    FileNames = Directory.GetFiles(sPath, "P*.*")

                    ' Cleared once before the loop, so the key list collects the keys of all price
                    ' files together.
                    KeyList.Clear()

                    DatEntryList.Items.Clear()

                    'Alle P*.* Datein auswerten:
                    For Each aFileName In FileNames

                        'Dictionary initialisieren und laden
                        DatContent = New TDynamicDictionary(Of Integer, Dictionary(Of String, String))

                        Dat.Load(aFileName)
                        DatContent = Dat.GetDatContent()

                        'Die Plus eintraege noch einfuegen
                        If (DatContent IsNot Nothing) Then

                            'Entry Id
                            For Each iID As Integer In DatContent.Keys

                                'DatEntrys updaten
                                DatContent(iID)("plu") = 123

                            Next
                        End If

                        'Inhalte anzeigen
                        ShowDatContent()
                        ShowGrid()
                    Next

                    Return True

                End If

                Return False

            End If

            'File selektieren

            'Diag
            OpenFileDialog.Filter = "dat files (*.dat)|*.dat|all files (*.*)|*.*"
            OpenFileDialog.FilterIndex = 1
            OpenFileDialog.RestoreDirectory = True
            OpenFileDialog.Multiselect = False
            OpenFileDialog.CheckPathExists = True
            OpenFileDialog.CheckFileExists = True
            OpenFileDialog.DereferenceLinks = False

            If OpenFileDialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then

                'Titelzeilzeile mal.... 
                Me.Text = OpenFileDialog.FileName & "-> Excel"

                'Dateiname nur uebergeben
                Dat.Load(OpenFileDialog.FileName)

                'Content aktuell
                DatContent = Dat.GetDatContent()

                KeyList.Clear()

                DatEntryList.Items.Clear()

                'Inhalte anzeigen
                ShowDatContent()
                ShowGrid()

                Return True

            End If

            Return False

        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("Fehler bei SelectDatFile" & ex.Message, ex)
            MainWindow.AusgabeDebug("Fehler bei SelectDatFile" & ex.Message)
        End Try

    End Function

    'DatVerzeichnis setzen:
    Public Sub SetDatDirectory(ByVal Path As String)
        OpenFileDialog.InitialDirectory = Path
        ' Clears the designer's default text so the dialog does not prefill a file name.
        OpenFileDialog.FileName = ""
    End Sub

    'Anzahl der Spalten festlegen
    Private Sub ColumnCounter_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ColumnCounter.ValueChanged
        ' Columns are added or removed at the end; removed columns lose their mapped header. The
        ' range is 1 to 999.
        DataGrid.ColumnCount = Convert.ToInt32(ColumnCounter.Value)
    End Sub

    'DatContent in das Grid Übertragen:
    Private Sub DatContentToGrid()

        ' Rows.Add inserts above the trailing new-row, so iStart is the index where the appended
        ' rows begin. With 3 rows shown and 4 entries, rows 2 to 5 get entries 1 to 4.
        Dim iStart As Integer = DataGrid.Rows.Count - 1
        Dim i As Integer = iStart

        'Zeilen einfügen...
        If (DatContent.Count > 0) Then

            'Zeilen einfügen
            While (i < DatContent.Count + iStart)
                i = i + 1
                DataGrid.Rows.Add()
            End While

            'Vorhandene Spalten abarbeiten
            i = iStart
            ' Entries are read by key 1 to Count, so the keys must run contiguously from 1.
            While (i < DatContent.Count + iStart)

                For iCol As Integer = 0 To DataGrid.Columns.Count - 1

                    ' The header text is the dictionary key; a column whose key an entry lacks
                    ' stays empty for that row.
                    Dim ColKey As String = DataGrid.Columns(iCol).HeaderText

                    Dim strVal As String

                    DataGrid.Columns(iCol).SortMode = DataGridViewColumnSortMode.NotSortable

                    'falls key nicht im Dict, dann trotzdem Spalte anlegen, aber hier leer lassen!
                    strVal = ""

                    If (DatContent(i - iStart + 1).ContainsKey(ColKey)) Then
                        strVal = DatContent(i - iStart + 1)(ColKey)
                    End If

                    DataGrid.Item(iCol, i).Value = strVal

                Next

                i = i + 1
            End While

        End If

    End Sub

    'Hier wird der Dat Inhalt in das Grid übertragen ...
    Private Sub LoadDat_Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadDat_Btn.Click

        Try

            Dim aFileName As String
            Dim plu As String

            'Hier die Dateien die da vorhanden sind einlesen
            plu = ""

            ' The single file was already read in SelectDatFile, so only the grid is refilled
            ' here.
            If (m_PriceMode = False) Then
                'Kwick Inhalt reinladen
                DataGrid.Rows.Clear()

                DatContentToGrid()

                Return

            Else

                'Die Daten für die Plus als Array einlesen
                DataGrid.Rows.Clear()

                ' Rows are cleared once, so each file's entries are appended below those of the
                ' previous files.
                For Each aFileName In FileNames

                    ' The file name without its extension and its leading "P" is the plu, so
                    ' "P4711.A" gives "4711".
                    plu = Path.GetFileNameWithoutExtension(aFileName).Substring(1)

                    Dat.Load(aFileName)

                    'Content aktuell
                    DatContent = Dat.GetDatContent()

                    'Dictionary aktualisieren -> Hier das Plus hinzufügen
                    For Each iID As Integer In DatContent.Keys

                        'DatEntrys updaten
                        DatContent(iID)("plu") = plu

                    Next

                    'Inhalte ausgeben
                    DatContentToGrid()

                Next

            End If

        Catch ex As Exception
            MessageBox.Show("Fehler bei LoadDat_Btn_Click: " & ex.Message)
        End Try

    End Sub

    'Excel Erzeugen:
    Private Sub Excel_Btn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Excel_Btn.Click

        Dim xlApp As New Excel.Application()

        ' The workbook is left open in a visible Excel for the user to save.
        xlApp.Visible = True

        Dim xlWorkBook As Excel.Workbook = xlApp.Workbooks.Add()

        Dim xlWorkSheet1 As Excel.Worksheet = CType(xlWorkBook.ActiveSheet, Excel.Worksheet)

        With DataGrid

            For i As Integer = 0 To .Columns.Count - 1

                ' Excel cells are 1-based; row 1 holds the headers and data starts in row 2.
                xlWorkSheet1.Cells(1, i + 1).Value = .Columns(i).HeaderText
                xlWorkSheet1.Cells(1, i + 1).Font.Bold = True

            Next

            Dim RowCount As Integer = .Rows.Count

            ' Skips the trailing new-row, which holds no entry.
            If .AllowUserToAddRows Then
                RowCount = RowCount - 1
            End If

            For i2 As Integer = 0 To RowCount - 1

                For i2Col As Integer = 0 To .Columns.Count - 1
                    xlWorkSheet1.Cells(i2 + 2, i2Col + 1).Value = Convert.ToString(.Rows(i2).Cells(i2Col).Value)
                Next

            Next
        End With

    End Sub

    'Bei Doppelclick soll die Header Zeile gefüllt werden als Depot Funktion:
    Private Sub DataGrid_ColumnHeaderMouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles DataGrid.ColumnHeaderMouseDoubleClick

        Dim iCol As Integer

        iCol = e.ColumnIndex

        'Wenn Element in Liste selektiert ist, den Text ins Grid schreiben falls eins selektiert ist:
        'Falls ein Element in der Liste selektiert ist ...
        Dim SelText As String = CType(DatEntryList.SelectedItem, String)
        If SelText Is Nothing Then Return

        'Wenn Element angeklickt wurde, dann löschen ...
        If (SelText = DataGrid.Columns(iCol).HeaderText) Then
            ' Double-clicking a header that already shows the selected key clears it; otherwise
            ' the selected key replaces it.
            DataGrid.Columns(iCol).HeaderText = ""
        Else
            'Header generieren
            DataGrid.Columns(iCol).HeaderText = SelText
        End If

    End Sub

End Class
