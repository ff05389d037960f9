''' <summary>
''' A dat file holds one entry a line, each field as key=value with a TAB between fields. The key
''' ends at the first "=", so a value may hold "=". Load numbers the entries 1, 2, 3 ... in file
''' order; Save writes them in key order.
''' </summary>
Public Class TDatFile
    Private Const FieldSeparator As Char = vbTab
    Private DatContent As New TDynamicDictionary(Of Integer, Dictionary(Of String, String))

    ''' <summary>
    ''' A missing file loads as empty content.
    ''' </summary>
    Public Sub Load(ByVal FileName As String)
        DatContent = New TDynamicDictionary(Of Integer, Dictionary(Of String, String))
        Dim DatFile As New TFile(FileName, TFile.FileOpenMode.Read, TFile.FileType.Text)
        For Each line As String In DatFile.ReadAllLines()
            If line.Trim.Length = 0 Then Continue For
            Dim Entry As New Dictionary(Of String, String)
            For Each field As String In line.Split(FieldSeparator)
                Dim pos As Integer = field.IndexOf("=")
                If pos > 0 Then Entry(field.Substring(0, pos)) = field.Substring(pos + 1)
            Next
            DatContent(DatContent.Count + 1) = Entry
        Next
        DatFile.Close()
    End Sub

    Public Function GetDatContent() As TDynamicDictionary(Of Integer, Dictionary(Of String, String))
        Return DatContent
    End Function

    Public Sub SetDatContent(ByVal Content As TDynamicDictionary(Of Integer, Dictionary(Of String, String)))
        DatContent = Content
    End Sub

    Public Sub Save(ByVal FileName As String)
        Dim DatFile As New TFile(FileName, TFile.FileOpenMode.Create, TFile.FileType.Text)
        For Each Entry As Dictionary(Of String, String) In DatContent.Values
            DatFile.WriteLine(String.Join(FieldSeparator, Entry.Select(Function(field) field.Key & "=" & field.Value)))
        Next
        DatFile.Close()
    End Sub
End Class
