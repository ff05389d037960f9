Imports System.Collections.Generic

''' <summary>
''' Keeps the file as a list of lines plus two tables that map each section name,
''' case-insensitively, to the line index of its header and of its last line. Every change that
''' shifts line indexes has to be followed by CalcSections.
''' </summary>
Public Class TMyIniFile

    Private m_FileName As String
    Private m_Lines As New List(Of String)

    '
    'Hilfstabellen, die die Sektionsnamen als Index benutzen
    'und als Werte die Zeilennummern
    '
    Private m_SectionStart As New Dictionary(Of String, Integer)(System.StringComparer.InvariantCultureIgnoreCase)
    Private m_SectionEnd As New Dictionary(Of String, Integer)(System.StringComparer.InvariantCultureIgnoreCase)
    '
    ' Kommentare aus einer Zeile weoglassen
    '
    Shared Function StripComments(ByVal Line As String) As String
        Dim ReturnValue As String = Line
        If ReturnValue.Contains(";") Then
            ' Everything from the first ";" on is dropped, so keys and values cannot contain ";".
            ' "Port=25 ;smtp" gives "Port=25 " with the trailing space kept.
            ReturnValue = Left(Line, Line.IndexOf(";"))
        End If
        Return ReturnValue
    End Function

    '
    'Testen ob eine Zeile eine Sektion ist,
    '
    Private Function IsSection(ByVal Line As String) As Boolean
        Dim ReturnValue As Boolean = False
        Line = StripComments(Line)

        ' Any line where a "[" comes before a "]" counts as a header, so an entry whose value
        ' holds "[x]" also starts a section.
        If Line.Contains("[") And Line.Contains("]") Then
            'Kann aber auch sein, dass eckige klammem vertauscht sind ... ]soo[
            If Line.IndexOf("[") < Line.IndexOf("]") Then
                ReturnValue = True
            End If
        End If
        Return ReturnValue
    End Function

    '
    'Sektionsname aus einer Zeile holen
    '
    Private Function GetSectionName(ByVal line As String) As String
        Dim StartIndex As Integer
        Dim EndIndex As Integer
        Dim Length As Integer
        Dim ReturnValue As String = ""
        line = StripComments(line)
        If IsSection(line) Then
            StartIndex = line.IndexOf("[")
            EndIndex = line.IndexOf("]")
            ' For "[EMail] ;x" the "[" is at 0 and the "]" at 6, giving length 5 and "EMail".
            ' Spaces inside the brackets are kept.
            Length = EndIndex - StartIndex - 1
            ReturnValue = line.Substring(StartIndex + 1, Length)
        End If
        Return ReturnValue
    End Function

    '
    'Sektionstabellen anlegen
    '
    Private Sub CalcSections()
        Dim Sections As Boolean = False
        Dim SectionIDX As String = ""


        'Gegebenenfalls alte eintragungen loeschen
        m_SectionStart.Clear()
        m_SectionEnd.Clear()

        'alle Zeilen durchlaufen und Tabells aufbauen
        '
        Dim line As String
        Dim lineNo As Integer = -1
        For Each line In m_Lines
            lineNo += 1 'aktuelle Zeilennummer
            'sind wir jetzt bei einer Sektion angekommen?
            If IsSection(line) Then
                ' A section ends on the line before the next header, so an empty section gets its
                ' own header line as its end. Lines before the first header belong to no section.
                If Sections Then
                    'nach der erste mal, wo wir eine Sektion treffen,
                    'nehmen wir immer die ENDE der letzen Sektion auf
                    m_SectionEnd.Add(SectionIDX, lineNo - 1)
                End If
                ' A repeated header is ignored, and the lines after it up to the next header
                ' belong to no section; lookups only find the first occurrence.
                SectionIDX = GetSectionName(line)
                'Wurde die Sektion schon einmal verwendet
                If m_SectionStart.ContainsKey(SectionIDX.ToUpper) Then
                    'wenn ja, dann ignorieren wir sie
                    Sections = False
                Else
                    'sonst tragen wir sie neu ein
                    m_SectionStart.Add(SectionIDX, lineNo)
                    Sections = True
                End If
            End If
        Next
        ' The last section recorded runs to the last line of the file. An empty file records no
        ' section.
        If Sections Then
            m_SectionEnd.Add(SectionIDX, lineNo)
        End If
    End Sub

    '
    ' Eintragsnamen aus zeile ermitteln
    '
    Shared Function GetEntryKey(ByVal Line As String) As String
        Dim ReturnValue As String = ""
        Line = StripComments(Line)
        If Line.Contains("=") Then
            ' Only the text before the first "=" is the key. A line without "=" has the key "".
            ReturnValue = Left(Line, Line.IndexOf("=")).Trim
        End If
        Return ReturnValue
    End Function

    '
    ' Eineintragsvalue aus zeile ermitteln
    '
    Shared Function GetEntryValue(ByVal Line As String) As String
        Dim ReturnValue As String = ""
        Line = StripComments(Line)
        If Line.Contains("=") Then
            ' Mid counts from 1 and IndexOf from 0, so +2 starts right after the first "=". "Port
            ' = 25" has "=" at 5 and yields "25". Any further "=" stays in the value.
            ReturnValue = Mid(Line, Line.IndexOf("=") + 2).Trim
        End If
        Return ReturnValue
    End Function


    '
    'Liefert true, wenn die Seciton oder auch Sektion existiert
    '
    Public Function SectionExists(ByVal SectionName As String) As Boolean
        SectionName = SectionName.ToUpper
        For Each Key As String In m_SectionStart.Keys
            If Key.ToUpper = SectionName Then
                Return True
            End If
        Next
        Return False
    End Function

    '
    ' Sektion anlegen
    '
    Private Sub CreateSection(ByVal SectionName As String)
        ' New sections are always added at the end of the file.
        m_Lines.Add("[" & SectionName & "]")
        CalcSections()
    End Sub
    '
    'Sektion anlegen, falls noch nicht existiert
    '
    Public Sub CheckCreateSection(ByVal SectionName As String)
        If Not SectionExists(SectionName) Then
            CreateSection(SectionName)
        End If
    End Sub
    '
    'eine Zeile innerhalb z.B. am ende einer Sektion anfügen
    '
    Public Sub AppendLine(ByVal SectionName As String, ByVal Line As String)
        CheckCreateSection(SectionName)
        Dim EndIndex As Integer = SectionEndIndex(SectionName)
        ' Inserting after the section's last line keeps the new line inside the section. For a new
        ' section the end is the header, so the line lands right below it.
        m_Lines.Insert(EndIndex + 1, Line)
        CalcSections()
    End Sub
    '
    'neue Zeile für nach einer Sektion innerhalb einfügen
    '
    Public Sub InsertLine(ByVal SectionName As String, ByVal Line As String)
        CheckCreateSection(SectionName)
        Dim StartIndex As Integer = SectionStartIndex(SectionName)
        ' The new line becomes the first line of the section, ahead of existing entries.
        m_Lines.Insert(StartIndex + 1, Line)
        CalcSections()
    End Sub
    '
    ' eine Zeile löschen ... (gleich aufpassen)
    '
    Public Function RemoveLine(ByVal Index As Integer) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            ' An index out of range gives False instead of an exception. The section tables are
            ' rebuilt, since every line past Index moves up by one.
            m_Lines.RemoveAt(Index)
            CalcSections()
            ReturnValue = True
        Catch ex As Exception

        End Try
        Return ReturnValue
    End Function
    '
    'wie viele Zeilen hat die ini-Datei
    '
    Public Function LineCount() As Integer
        Return m_Lines.Count
    End Function

    '
    'Zeile aus ini-Datei zurückliefern, Zuweisung
    'kann im Moment keine neue Zeile anlegen
    '
    Default Property Line(ByVal Index As Integer) As String
        Get
            Dim ReturnValue As String = ""
            Try
                ReturnValue = m_Lines(Index)
            Catch ex As Exception

            End Try
            Return ReturnValue
        End Get
        Set(ByVal value As String)
            Try
                While Me.LineCount < Index + 1
                    m_Lines.Add("")
                End While
                m_Lines(Index) = value
                ' The line may be a section header, or lines were added, so the tables are rebuilt.
                CalcSections()
            Catch ex As Exception

            End Try
        End Set
    End Property

    '
    'Zeile mit Eintag suchen
    '
    Public Function GetEntryLine(ByVal Section As String, ByVal Entry As String) As String
        Dim ReturnValue As String = ""
        Dim Index As Integer
        Index = GetEntryIndex(Section, Entry)
        If Index >= 0 Then
            ReturnValue = Line(Index)
        End If
        Return ReturnValue
    End Function

    Public Function GetEntryValue(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As Integer) As Integer
        Dim ReturnValue As Integer = DefaultValue
        Dim ReadValue As String = ""
        ReadValue = GetEntryValue(Section, Entry, CStr(DefaultValue))
        ' A missing or empty entry yields the default text, which parses back to DefaultValue.
        ' Text that does not parse yields 0, because TryParse sets its result to 0 on failure.
        If ReadValue.Length > 0 Then Integer.TryParse(ReadValue, ReturnValue)
        Return ReturnValue
    End Function

    Public Function GetEntryValue(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As Boolean) As Boolean
        Dim ReturnValue As Boolean = DefaultValue
        Dim ReadValue As String = ""
        ReadValue = GetEntryValue(Section, Entry, CStr(DefaultValue))
        ' Only "True" or "False", in any case, parse. Anything else, such as "1", yields False.
        If ReadValue.Length > 0 Then Boolean.TryParse(ReadValue, ReturnValue)
        Return ReturnValue
    End Function

    '
    'Eintragswert suchen, und zurück geben
    '
    Public Function GetEntryValue(ByVal Section As String, ByVal Entry As String, ByVal DefaultValue As String) As String
        Dim ReturnValue As String = DefaultValue
        Dim Line As String = ""
        Dim Value As String = ""
        Line = GetEntryLine(Section, Entry)
        If Line.Length > 0 Then
            Value = GetEntryValue(Line)
            ' An entry written as "Key=" with nothing after it returns the default, as if it were
            ' missing.
            If Value.Length > 0 Then
                ReturnValue = Value
            End If
        End If
        Return ReturnValue
    End Function
    '
    'Zeilennummer von Eintrag finden
    '
    Public Function GetEntryIndex(ByVal Section As String, ByVal Entry As String) As Integer
        Dim StartIx As Integer = -1
        Dim EndIX As Integer
        Dim idx As Integer
        Dim Value As String
        Dim Key As String
        If SectionExists(Section) Then
            Entry = Entry.ToUpper
            StartIx = SectionStartIndex(Section)
            idx = StartIx
            EndIX = SectionEndIndex(Section)
            ' The scan includes the header line. Its key is usually "", so an empty Entry returns
            ' the header's index.
            While idx <= EndIX
                Value = m_Lines(idx)
                Key = GetEntryKey(Value).ToUpper
                If Key = Entry Then
                    Return idx
                End If
                idx += 1
            End While
        End If
        Return -1
    End Function
    '
    'Eintragswert setzen
    '
    Public Sub SetEntryValue(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        Dim Index As Integer
        Dim Line As String
        CheckCreateSection(Section)

        Index = GetEntryIndex(Section, Key)
        ' Replacing a line drops any comment it carried, and the key is written without spaces
        ' around "=".
        Line = Key & "=" & Value

        If Index >= 0 Then
            m_Lines.Item(Index) = Line
        Else
            Index = SectionStartIndex(Section)
            ' New keys go directly below the header, so keys added one after another end up in
            ' reverse order. The in-place replacement above needs no rebuild because no index
            ' shifts.
            m_Lines.Insert(Index + 1, Line)
            CalcSections()
        End If
    End Sub
    '
    'Liefert alle Sektionsnamen zurück
    '
    Public Function GetSections() As List(Of String)
        Dim ReturnValue As New List(Of String)
        For Each Zuordnung As KeyValuePair(Of String, Integer) In m_SectionStart
            ReturnValue.Add(Zuordnung.Key)
        Next
        Return ReturnValue
    End Function

    '
    'Index, wo eine Sektion anfängt zurückliefern
    '
    Public Function SectionStartIndex(ByVal SectionName As String) As Integer
        Dim ReturnValue As Integer = -1
        SectionName = SectionName.ToUpper
        For Each Key As String In m_SectionStart.Keys
            If Key.ToUpper = SectionName Then
                Return m_SectionStart(Key)
            End If
        Next
        Return ReturnValue
    End Function
    '
    'Index, wo eine Sektion aufhört zurückliefern
    '
    Private Function SectionEndIndex(ByVal SectionName As String) As Integer
        Dim ReturnValue As Integer = -1
        SectionName = SectionName.ToUpper
        For Each Key As String In m_SectionEnd.Keys
            If Key.ToUpper = SectionName Then
                ' If the end lies before the start, the header line is returned as the end.
                If m_SectionEnd(Key) < SectionStartIndex(Key) Then
                    Return SectionStartIndex(Key)
                Else
                    Return m_SectionEnd(Key)
                End If

            End If
        Next
        Return ReturnValue

    End Function

    '
    'Anzahl der Einträge in einer Sektion zurückliefern
    '
    Public Function SectionElementCount(ByVal SectionName As String) As Integer
        Dim ReturnValue As Integer = 0
        If SectionExists(SectionName) Then
            ' Counts every line after the header, blank and comment lines included. A header at 4
            ' and an end at 7 gives 3.
            Return SectionEndIndex(SectionName) - SectionStartIndex(SectionName)
        End If
        Return ReturnValue
    End Function

    '
    'Sektioneninhalt als StringListe zurückliefern, kommentare rausfiltern
    '
    Public Function GetSectionContent(ByVal SectionName As String, Optional ByVal WithComments As Boolean = False) As List(Of String)
        Dim ReturnValue As New List(Of String)
        Dim Zeile As String
        Dim idx As Integer
        SectionName = SectionName.ToUpper()
        If SectionExists(SectionName) Then

            If SectionEndIndex(SectionName) > SectionStartIndex(SectionName) Then
                For idx = SectionStartIndex(SectionName) + 1 To SectionEndIndex(SectionName)
                    Zeile = m_Lines(idx)
                    If Not WithComments Then
                        Zeile = StripComments(Zeile)
                    End If
                    ' Lines left empty after stripping comments are dropped. Lines of spaces only
                    ' are kept, since nothing is trimmed.
                    If Zeile.Length > 0 Then ReturnValue.Add(Zeile)
                Next
            End If

        End If
        Return ReturnValue
    End Function
    '
    'Ini-Datei unter einem anderen Namen speichern
    '
    Public Function Save(ByVal FileN As String) As Boolean
        ' The new name is kept even when writing fails, so a later Save() uses it.
        m_FileName = FileN
        Return Save()
    End Function

    '
    'Ini-Datei speichern
    '
    Public Function Save() As Boolean
        Dim ReturnValue As Boolean = False
        Dim Line As String
        Try
            Dim MyFile As TFile
            MyFile = New TFile(m_FileName, TFile.FileOpenMode.Create, TFile.FileType.Text, Nothing)
            If Not MyFile.IsOpen() Then Return False

            For Each Line In Me.m_Lines
                MyFile.WriteLine(Line)
            Next
            MyFile.Close()
            Return True
        Catch ex As Exception

        End Try
        Return ReturnValue
    End Function

    '
    'Ini-Datei laden, und die zeilen Parsen, muss visibile sein ...
    '
    Public Function Load(ByVal FileName As String) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            Dim MyFile As TFile

            ' The old lines are cleared before reading, so a failed load leaves no lines and the
            ' previous file name.
            m_Lines.Clear()
            MyFile = New TFile(FileName, TFile.FileOpenMode.Read, TFile.FileType.Text, Nothing)
            m_Lines = MyFile.ReadAllLines
            MyFile.Close()
            CalcSections()


            m_FileName = FileName
            Return True
        Catch ex As Exception
            ' The tables must follow the cleared lines, or later lookups index past them.
            CalcSections()
        End Try
        Return ReturnValue
    End Function

End Class
