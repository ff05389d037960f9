' Stand-in for Excel's interop assembly (Microsoft.Office.Interop.Excel), written for this project
' because Excel cannot run here and no package registry here serves the assembly. It holds only the
' members DatFileToExcel.Excel_Btn_Click uses. The cells are kept in memory, and since the program
' leaves the workbook open for the user, every value set rewrites the active sheet to Book<n>.csv in
' the working folder (";" between cells) so that what Excel would show can be read.
Imports System.IO
Imports System.Text

Namespace Microsoft.Office.Interop.Excel

    Public Class Application
        Public Property Visible As Boolean
        Public ReadOnly Property Workbooks As New Workbooks()
    End Class

    Public Class Workbooks
        ' Excel numbers new workbooks Book1, Book2 ... while it runs.
        Private Shared LastNumber As Integer = 0

        Public Function Add() As Workbook
            LastNumber += 1
            Return New Workbook(Path.Combine(Environment.CurrentDirectory, "Book" & LastNumber & ".csv"))
        End Function
    End Class

    Public Class Workbook
        Private ReadOnly Sheet As Worksheet

        Friend Sub New(ByVal CsvFileName As String)
            Sheet = New Worksheet(CsvFileName)
        End Sub

        ' Typed Object as in Excel, so callers cast it to Worksheet.
        Public ReadOnly Property ActiveSheet As Object
            Get
                Return Sheet
            End Get
        End Property
    End Class

    Public Class Worksheet
        Private ReadOnly CsvFileName As String
        Private ReadOnly CellsByRow As New SortedDictionary(Of Integer, SortedDictionary(Of Integer, Range))

        Friend Sub New(ByVal CsvFileName As String)
            Me.CsvFileName = CsvFileName
        End Sub

        ''' <summary>
        ''' Row and column start at 1. The same cell always gives the same Range.
        ''' </summary>
        Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Column As Integer) As Range
            Get
                If Row < 1 OrElse Column < 1 Then Throw New ArgumentOutOfRangeException("Row/Column", "Excel cells start at row 1, column 1.")
                If Not CellsByRow.ContainsKey(Row) Then CellsByRow(Row) = New SortedDictionary(Of Integer, Range)
                If Not CellsByRow(Row).ContainsKey(Column) Then CellsByRow(Row)(Column) = New Range(Me)
                Return CellsByRow(Row)(Column)
            End Get
        End Property

        ''' <summary>
        ''' Writes rows 1 to the last row with a value, each with columns 1 to the last column with a
        ''' value; empty cells stay empty between the separators.
        ''' </summary>
        Friend Sub WriteCsv()
            Dim LastRow As Integer = 0
            Dim LastColumn As Integer = 0
            For Each RowEntry In CellsByRow
                For Each CellEntry In RowEntry.Value
                    If CellEntry.Value.Value IsNot Nothing Then
                        LastRow = Math.Max(LastRow, RowEntry.Key)
                        LastColumn = Math.Max(LastColumn, CellEntry.Key)
                    End If
                Next
            Next
            Dim Text As New StringBuilder()
            For Row As Integer = 1 To LastRow
                Dim Fields As New List(Of String)
                For Column As Integer = 1 To LastColumn
                    Dim CellText As String = ""
                    If CellsByRow.ContainsKey(Row) AndAlso CellsByRow(Row).ContainsKey(Column) Then
                        CellText = Convert.ToString(CellsByRow(Row)(Column).Value)
                    End If
                    ' A text holding the separator, a quote or a line break is quoted, as Excel does.
                    If CellText.IndexOfAny({";"c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                        CellText = """" & CellText.Replace("""", """""") & """"
                    End If
                    Fields.Add(CellText)
                Next
                Text.Append(String.Join(";", Fields)).Append(ControlChars.CrLf)
            Next
            File.WriteAllText(CsvFileName, Text.ToString())
        End Sub
    End Class

    Public Class Range
        Private ReadOnly Sheet As Worksheet
        Private CellValue As Object

        Friend Sub New(ByVal Sheet As Worksheet)
            Me.Sheet = Sheet
        End Sub

        Public Property Value As Object
            Get
                Return CellValue
            End Get
            Set(ByVal NewValue As Object)
                CellValue = NewValue
                Sheet.WriteCsv()
            End Set
        End Property

        Public ReadOnly Property Font As New Font
    End Class

    Public Class Font
        ' Bold does not show in the csv file, so setting it writes nothing.
        Public Property Bold As Object = False
    End Class

End Namespace
