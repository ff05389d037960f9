' Stand-in for the Crystal Reports runtime (plain text rendering), written for this project.
' Namespace CrystalDecisions.CrystalReports.Engine: the report document TCrystalWindow loads,
' feeds, renders, exports and prints. It renders plain text only.
'
' Stand-in report format (*.rpt): a plain text file, one statement a line; empty lines and lines
' starting with "#" are skipped, keywords ignore case:
'   table <name>                 a table of the report
'   field <name> <valuetype>     a field of the table above it
'   source <file>                the text data source of the table above it, as a report stores
'                                it: ';'-separated, first line the column names, code page 850
'                                (UTF-8 where the file starts with a byte order mark); the path is
'                                relative to the working folder
'   parameter <name> <valuetype> a parameter field
'   formula <name> <text>        a formula field; the rest of the line is its text
'   subreport <file>             a subreport, a .rpt file of this format (relative to this file)
' Value types: booleanfield, numberfield, int32sfield, datetimefield, stringfield,
' persistentmemofield. A missing or unreadable file, an unknown keyword or value type makes Load
' throw.

Imports System.Data
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports CrystalDecisions.Shared

Namespace CrystalDecisions.CrystalReports.Engine

    Public Class ReportDocument

        Private m_Name As String = ""
        Private m_Loaded As Boolean
        Private ReadOnly m_Database As New Database
        Private ReadOnly m_DataDefinition As New DataDefinition
        Private ReadOnly m_Subreports As New Subreports
        Private ReadOnly m_PrintOptions As New PrintOptions

        Public ReadOnly Property Database As Database
            Get
                Return m_Database
            End Get
        End Property

        Public ReadOnly Property DataDefinition As DataDefinition
            Get
                Return m_DataDefinition
            End Get
        End Property

        Public ReadOnly Property Subreports As Subreports
            Get
                Return m_Subreports
            End Get
        End Property

        Public ReadOnly Property PrintOptions As PrintOptions
            Get
                Return m_PrintOptions
            End Get
        End Property

        ''' <summary>The parameters with copies of their current values.</summary>
        Public ReadOnly Property ParameterFields As ParameterFields
            Get
                Dim result As New ParameterFields
                For Each definition As ParameterFieldDefinition In m_DataDefinition.ParameterFields
                    Dim field As New ParameterField With {.Name = definition.Name}
                    For Each value In definition.CurrentValues
                        field.CurrentValues.Add(value)
                    Next
                    field.HasCurrentValue = field.CurrentValues.Count > 0
                    result.Add(field)
                Next
                Return result
            End Get
        End Property

        Public Sub Load(ByVal filename As String)
            LoadFile(filename, True)
        End Sub

        Private Sub LoadFile(ByVal filename As String, ByVal allowSubreports As Boolean)
            Dim lines As String() = File.ReadAllLines(filename)
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(filename))
            Dim database As New Database
            Dim definition As New DataDefinition
            Dim subreports As New Subreports
            Dim current As Table = Nothing
            For number = 1 To lines.Length
                Dim line As String = lines(number - 1).Trim()
                If line = "" OrElse line.StartsWith("#") Then Continue For
                Dim parts As String() = line.Split(New Char() {" "c, ControlChars.Tab}, 3, StringSplitOptions.RemoveEmptyEntries)
                Dim where As String = filename & " line " & number & ": "
                Select Case parts(0).ToLowerInvariant()
                    Case "table"
                        Need(parts, 2, where)
                        current = New Table(parts(1))
                        database.Tables.Add(current)
                    Case "field"
                        Need(parts, 3, where)
                        If current Is Nothing Then Throw New InvalidDataException(where & "field before any table")
                        current.Fields.Add(New FieldDefinition(parts(1), ParseType(parts(2), where)))
                    Case "source"
                        Need(parts, 2, where)
                        If current Is Nothing Then Throw New InvalidDataException(where & "source before any table")
                        current.Source = line.Substring(parts(0).Length).Trim()
                    Case "parameter"
                        Need(parts, 3, where)
                        definition.ParameterFields.Add(New ParameterFieldDefinition(parts(1), ParseType(parts(2), where)))
                    Case "formula"
                        Need(parts, 2, where)
                        definition.FormulaFields.Add(New FormulaFieldDefinition(parts(1), If(parts.Length > 2, parts(2), "")))
                    Case "subreport"
                        Need(parts, 2, where)
                        If Not allowSubreports Then Throw New InvalidDataException(where & "a subreport cannot hold subreports")
                        Dim subreport As New ReportDocument
                        Dim subName As String = line.Substring(parts(0).Length).Trim()
                        subreport.LoadFile(Path.Combine(folder, subName), False)
                        subreports.Add(subreport)
                    Case Else
                        Throw New InvalidDataException(where & "unknown keyword " & parts(0))
                End Select
            Next
            m_Database.Tables.Clear()
            For Each t In database.Tables
                m_Database.Tables.Add(t)
            Next
            m_DataDefinition.ParameterFields.Clear()
            For Each p In definition.ParameterFields
                m_DataDefinition.ParameterFields.Add(p)
            Next
            m_DataDefinition.FormulaFields.Clear()
            For Each f In definition.FormulaFields
                m_DataDefinition.FormulaFields.Add(f)
            Next
            m_Subreports.Clear()
            For Each s In subreports
                m_Subreports.Add(s)
            Next
            m_Name = Path.GetFileNameWithoutExtension(filename)
            m_Loaded = True
        End Sub

        Private Shared Sub Need(ByVal parts As String(), ByVal count As Integer, ByVal where As String)
            If parts.Length < count Then Throw New InvalidDataException(where & parts(0) & " needs " & (count - 1) & " word(s)")
        End Sub

        Private Shared Function ParseType(ByVal text As String, ByVal where As String) As FieldValueType
            Dim result As FieldValueType
            If [Enum].TryParse(text, True, result) AndAlso [Enum].IsDefined(GetType(FieldValueType), result) AndAlso Not IsNumeric(text) Then
                Return result
            End If
            Throw New InvalidDataException(where & "unknown value type " & text)
        End Function

        ''' <summary>
        ''' Reads the rows of every table given a SQL Server through ApplyLogOnInfo, or else, when
        ''' it was given no SetDataSource either, of its own source file, in this report and its
        ''' subreports, and drops the current parameter values.
        ''' </summary>
        Public Sub Refresh()
            CheckLoaded()
            For Each t As Table In m_Database.Tables
                t.ReadRows()
            Next
            For Each p As ParameterFieldDefinition In m_DataDefinition.ParameterFields
                p.ApplyCurrentValues(New ParameterValues)
            Next
            For Each s As ReportDocument In m_Subreports
                s.Refresh()
            Next
        End Sub

        Private Sub CheckLoaded()
            If Not m_Loaded Then Throw New InvalidOperationException("No report is loaded.")
        End Sub

        ''' <summary>Closes the document: it holds nothing until it is loaded again.</summary>
        Public Sub Close()
            m_Loaded = False
            m_Name = ""
            m_Database.Tables.Clear()
            m_DataDefinition.ParameterFields.Clear()
            m_DataDefinition.FormulaFields.Clear()
            m_Subreports.Clear()
        End Sub

        ''' <summary>The plain rendering: tables with their rows, then parameter values and formula texts.</summary>
        Friend Function RenderText() As String
            CheckLoaded()
            Dim sb As New StringBuilder
            Render(sb, "Report " & m_Name)
            Return sb.ToString()
        End Function

        Private Sub Render(ByVal sb As StringBuilder, ByVal title As String)
            sb.AppendLine(title)
            sb.AppendLine(New String("="c, title.Length))
            For Each t As Table In m_Database.Tables
                t.Render(sb)
            Next
            If m_DataDefinition.ParameterFields.Count > 0 Then
                sb.AppendLine("Parameters")
                For Each p As ParameterFieldDefinition In m_DataDefinition.ParameterFields
                    Dim values As New List(Of String)
                    For Each v As ParameterDiscreteValue In p.CurrentValues
                        values.Add(If(v.Value Is Nothing, "", v.Value.ToString()))
                    Next
                    sb.AppendLine("  " & p.Name & " = " & String.Join(", ", values))
                Next
                sb.AppendLine()
            End If
            If m_DataDefinition.FormulaFields.Count > 0 Then
                sb.AppendLine("Formulas")
                For Each f As FormulaFieldDefinition In m_DataDefinition.FormulaFields
                    sb.AppendLine("  " & f.Name & " = " & f.Text)
                Next
                sb.AppendLine()
            End If
            For Each s As ReportDocument In m_Subreports
                s.Render(sb, "Subreport " & s.m_Name)
            Next
        End Sub

        ''' <summary>Writes the plain rendering to the file, whatever format is asked.</summary>
        Public Sub ExportToDisk(ByVal formatType As ExportFormatType, ByVal fileName As String)
            ' This stub ignores formatType and always writes plain UTF-8 text, whereas Crystal
            ' Reports writes the file in the chosen export format, such as PDF or Excel.
            File.WriteAllText(fileName, RenderText(), Encoding.UTF8)
        End Sub

        ''' <summary>Prints the plain rendering on PrintOptions.PrinterName through System.Drawing.Printing.</summary>
        Public Sub PrintToPrinter(ByVal nCopies As Integer, ByVal collated As Boolean, ByVal startPageN As Integer, ByVal endPageN As Integer)
            Dim lines As String() = RenderText().Replace(ControlChars.CrLf, ControlChars.Lf).Split(ControlChars.Lf)
            Using document As New System.Drawing.Printing.PrintDocument()
                document.DocumentName = m_Name
                document.PrintController = New System.Drawing.Printing.StandardPrintController()
                If m_PrintOptions.PrinterName <> "" Then document.PrinterSettings.PrinterName = m_PrintOptions.PrinterName
                If Not document.PrinterSettings.IsValid Then
                    Throw New InvalidOperationException("Printer " & m_PrintOptions.PrinterName & " is not available.")
                End If
                document.PrinterSettings.Copies = CShort(Math.Max(1, nCopies))
                document.PrinterSettings.Collate = collated
                Using font As New Font(FontFamily.GenericMonospace, 9)
                    Dim nextLine As Integer = 0
                    Dim page As Integer = 0
                    AddHandler document.PrintPage,
                        Sub(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs)
                            page += 1
                            Dim lineHeight As Single = font.GetHeight(e.Graphics)
                            Dim y As Single = e.MarginBounds.Top
                            Dim skip As Boolean = startPageN > 0 AndAlso page < startPageN
                            Do While nextLine < lines.Length AndAlso y + lineHeight <= e.MarginBounds.Bottom
                                If Not skip Then e.Graphics.DrawString(lines(nextLine), font, Brushes.Black, e.MarginBounds.Left, y)
                                y += lineHeight
                                nextLine += 1
                            Loop
                            e.HasMorePages = nextLine < lines.Length AndAlso Not (endPageN > 0 AndAlso page >= endPageN)
                        End Sub
                    document.Print()
                End Using
            End Using
        End Sub
    End Class

    Public Class Subreports
        Inherits System.Collections.ObjectModel.Collection(Of ReportDocument)
    End Class

    Public Class Database
        Public ReadOnly Property Tables As New Tables
    End Class

    Public Class Tables
        Inherits System.Collections.ObjectModel.Collection(Of Table)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As Table
            Get
                For Each t In Me
                    If String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase) Then Return t
                Next
                Throw New ArgumentException("The report has no table " & name)
            End Get
        End Property
    End Class

    Public Class Table
        Private m_Rows As DataTable
        Private m_Server As ConnectionInfo
        Private m_HasDataSource As Boolean

        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Fields As New FieldDefinitions
        Public Property LogOnInfo As New TableLogOnInfo
        Friend Property Source As String = ""

        ''' <summary>Keeps the rows; they are shown under the fields of the same name.</summary>
        Public Sub SetDataSource(ByVal dataTable As DataTable)
            m_Rows = dataTable
            m_Server = Nothing
            m_HasDataSource = True
        End Sub

        ''' <summary>From now on Refresh reads the rows from that SQL Server (SELECT * FROM [table]).</summary>
        Public Sub ApplyLogOnInfo(ByVal logOnInfo As TableLogOnInfo)
            Me.LogOnInfo = logOnInfo
            m_Server = logOnInfo.ConnectionInfo
        End Sub

        Friend Sub ReadRows()
            If m_Server Is Nothing Then
                If Not m_HasDataSource AndAlso Source <> "" Then m_Rows = ReadSource()
                Return
            End If
            Dim builder As New System.Data.SqlClient.SqlConnectionStringBuilder()
            builder.DataSource = m_Server.ServerName
            If m_Server.DatabaseName <> "" Then builder.InitialCatalog = m_Server.DatabaseName
            If m_Server.UserID <> "" Then
                builder.UserID = m_Server.UserID
                builder.Password = m_Server.Password
            Else
                builder.IntegratedSecurity = True
            End If
            Dim result As New DataTable(Name)
            Using connection As New System.Data.SqlClient.SqlConnection(builder.ConnectionString)
                ' This stub always selects every column of a server table named like the report
                ' table, whereas Crystal Reports runs the query stored in the report against the
                ' given server.
                Using adapter As New System.Data.SqlClient.SqlDataAdapter("SELECT * FROM [" & Name.Replace("]", "]]") & "]", connection)
                    adapter.Fill(result)
                End Using
            End Using
            m_Rows = result
        End Sub

        ''' <summary>The rows of the source file, all values text; a line's missing fields stay empty.</summary>
        Private Function ReadSource() As DataTable
            Dim result As New DataTable(Name)
            Using reader As New StreamReader(Source, Encoding.GetEncoding(850), True)
                Dim line As String = reader.ReadLine()
                If line Is Nothing Then Return result
                For Each column In line.Split(";"c)
                    result.Columns.Add(column.Trim())
                Next
                line = reader.ReadLine()
                Do While line IsNot Nothing
                    If line <> "" Then result.Rows.Add(line.Split(";"c).Take(result.Columns.Count).ToArray())
                    line = reader.ReadLine()
                Loop
            End Using
            Return result
        End Function

        Friend Sub Render(ByVal sb As StringBuilder)
            sb.AppendLine("Table " & Name)
            Dim names As New List(Of String)
            For Each f As FieldDefinition In Fields
                names.Add(f.Name)
            Next
            sb.AppendLine("  " & String.Join(" | ", names))
            Dim count As Integer = 0
            If m_Rows IsNot Nothing Then
                For Each row As DataRow In m_Rows.Rows
                    If row.RowState = DataRowState.Deleted Then Continue For
                    Dim values As New List(Of String)
                    For Each f As FieldDefinition In Fields
                        values.Add(FormatValue(row, f.Name))
                    Next
                    sb.AppendLine("  " & String.Join(" | ", values))
                    count += 1
                Next
            End If
            sb.AppendLine("  (" & count & If(count = 1, " row)", " rows)"))
            sb.AppendLine()
        End Sub

        Private Shared Function FormatValue(ByVal row As DataRow, ByVal column As String) As String
            If Not row.Table.Columns.Contains(column) Then Return ""
            Dim value = row(column)
            If value Is Nothing OrElse IsDBNull(value) Then Return ""
            If TypeOf value Is DateTime Then
                Dim d = DirectCast(value, DateTime)
                Return If(d.TimeOfDay = TimeSpan.Zero, d.ToString("yyyy-MM-dd"), d.ToString("yyyy-MM-dd HH:mm:ss"))
            End If
            If TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
            Return value.ToString()
        End Function
    End Class

    Public Class FieldDefinition
        Friend Sub New(ByVal name As String, ByVal valueType As FieldValueType)
            Me.Name = name
            Me.ValueType = valueType
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ValueType As FieldValueType
    End Class

    Public Class FieldDefinitions
        Inherits System.Collections.ObjectModel.Collection(Of FieldDefinition)
    End Class

    Public Class DataDefinition
        Public ReadOnly Property ParameterFields As New ParameterFieldDefinitions
        Public ReadOnly Property FormulaFields As New FormulaFieldDefinitions
    End Class

    Public Class ParameterFieldDefinition
        Private m_Values As New ParameterValues

        Friend Sub New(ByVal name As String, ByVal valueType As FieldValueType)
            Me.Name = name
            Me.ValueType = valueType
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property ValueType As FieldValueType

        ''' <summary>A copy of the current values; ApplyCurrentValues changes them.</summary>
        Public ReadOnly Property CurrentValues As ParameterValues
            Get
                Dim copy As New ParameterValues
                For Each v In m_Values
                    copy.Add(v)
                Next
                Return copy
            End Get
        End Property

        ''' <summary>Takes copies of the values, so later changes to the given objects do not reach the report.</summary>
        Public Sub ApplyCurrentValues(ByVal currentValues As ParameterValues)
            Dim copy As New ParameterValues
            For Each v In currentValues
                If TypeOf v Is ParameterDiscreteValue Then
                    copy.Add(DirectCast(DirectCast(v, ParameterDiscreteValue).Clone(), ParameterValue))
                Else
                    copy.Add(v)
                End If
            Next
            m_Values = copy
        End Sub
    End Class

    Public Class ParameterFieldDefinitions
        Inherits System.Collections.ObjectModel.Collection(Of ParameterFieldDefinition)
    End Class

    Public Class FormulaFieldDefinition
        Friend Sub New(ByVal name As String, ByVal text As String)
            Me.Name = name
            Me.Text = text
        End Sub

        Public ReadOnly Property Name As String
        Public Property Text As String

        ''' <summary>
        ''' Fails on an unbalanced quote (" or ') or parenthesis and says why in errorString.
        ''' </summary>
        Public Function Check(ByRef errorString As String) As Boolean
            ' This stub only checks that quotes and parentheses are balanced, whereas Crystal
            ' Reports checks the full formula syntax. A formula that passes here can still fail
            ' there.
            Dim depth As Integer = 0
            Dim quote As Char = Nothing
            Dim quoteAt As Integer = 0
            Dim t As String = If(Text, "")
            For i = 0 To t.Length - 1
                Dim c As Char = t(i)
                If quote <> Nothing Then
                    If c = quote Then
                        If i + 1 < t.Length AndAlso t(i + 1) = quote Then
                            i += 1 ' doubled quote inside a string
                        Else
                            quote = Nothing
                        End If
                    End If
                ElseIf c = """"c OrElse c = "'"c Then
                    quote = c
                    quoteAt = i + 1
                ElseIf c = "("c Then
                    depth += 1
                ElseIf c = ")"c Then
                    depth -= 1
                    If depth < 0 Then
                        errorString = "Formula " & Name & ": "")"" at position " & (i + 1) & " has no matching ""("""
                        Return False
                    End If
                End If
            Next
            If quote <> Nothing Then
                errorString = "Formula " & Name & ": the string started with " & quote & " at position " & quoteAt & " is not closed"
                Return False
            End If
            If depth > 0 Then
                errorString = "Formula " & Name & ": " & depth & " ""("" not closed"
                Return False
            End If
            errorString = ""
            Return True
        End Function
    End Class

    Public Class FormulaFieldDefinitions
        Inherits System.Collections.ObjectModel.Collection(Of FormulaFieldDefinition)

        Default Public Overloads ReadOnly Property Item(ByVal name As String) As FormulaFieldDefinition
            Get
                For Each f In Me
                    If String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase) Then Return f
                Next
                Throw New ArgumentException("The report has no formula " & name)
            End Get
        End Property
    End Class

    Public Class PrintOptions
        Public Property PrinterName As String = ""
        ''' <summary>
        ''' This property and the three below are only stored in this stub, and PrintToPrinter never
        ''' applies them. Crystal Reports prints with the chosen orientation, paper size, paper
        ''' source and duplex.
        ''' </summary>
        Public Property PaperOrientation As PaperOrientation
        Public Property PaperSize As PaperSize
        Public Property PaperSource As PaperSource
        Public Property PrinterDuplex As PrinterDuplex
    End Class

End Namespace
