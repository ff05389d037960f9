Imports System.IO
Imports NLog


''' <summary>
''' Most static helpers log failures through NLog and return False, Nothing or the input instead of
''' throwing. An instance wraps one file in text or binary mode, and most instance methods log and
''' return when used in the wrong mode.
''' </summary>
Public Class TFile
    Dim ErrorString As String
    Private m_stream As FileStream
    Private m_reader As BinaryReader
    Private m_writer As BinaryWriter
    Private m_textreader As StreamReader
    Private m_textwriter As StreamWriter
    Private m_file As [String] = ""
    Private m_is_open As Boolean = False
    Private m_type As FileType
    Private m_mode As FileOpenMode

    ''' <summary>Gives the parent directory of the current working directory back
    ''' </summary>
    Public Shared Function ActualPath() As String
        ' Parent of the working directory, not the directory itself. Example: "C:\app\bin" gives
        ' "C:\app".
        Return IO.Path.GetDirectoryName(Environment.CurrentDirectory)

    End Function


    ''' <summary>Copies a file. An existing destination file is deleted first
    ''' </summary>
    Public Shared Function Copy(ByVal Source As String, ByVal Destination As String) As Boolean
        Dim ret As Boolean = False
        Try
            ' File.Copy without overwrite throws when the destination exists, so it is removed
            ' first. This happens before the copy is tried, so a missing source still leaves no
            ' destination file.
            If Exists(Destination) = True Then
                TFile.Delete(Destination, True)
            End If
            File.Copy(Source, Destination)
            ret = True
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("Copy " & Source _
                                                                & " to " & Destination _
                                                                , ex)

        End Try

        Return ret
    End Function

    ''' <summary>Moves a file by copying it and deleting the source afterwards
    ''' </summary>
    Public Shared Function Move(ByVal Source As String, ByVal Destination As String) As Boolean
        Dim ret As Boolean = False
        Try
            ' If the source cannot be deleted after the copy, False is returned although the
            ' destination copy already exists.
            ret = Copy(Source, Destination)
            If ret = True Then
                ret = Delete(Source)
            End If
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("Move " & Source _
                                                                & " to " & Destination _
                                                                , ex)

        End Try

        Return ret
    End Function
    ''' <summary>Renames a file.
    ''' </summary>
    Public Shared Function Rename(ByVal Oldname As String, ByVal NewName As String) As Boolean
        Dim _FileInfo As FileInfo
        Dim ret As Boolean = False
        Try
            _FileInfo = New FileInfo(Oldname)
            ' MoveTo throws when NewName already exists; unlike Copy, no existing target is
            ' removed.
            _FileInfo.MoveTo(NewName)
            ret = True
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("Rename " & Oldname _
                                                                & " to " & NewName _
                                                                , ex)
        End Try

        Return ret
    End Function

    ''' <summary>Gives the directory name of the given file back
    ''' </summary>
    Public Shared Function GetDirectoryNameWithoutFilename(ByVal FileName As String) As String
        ' On failure the input is returned unchanged. GetDirectoryName gives Nothing for a root
        ' such as "C:\" and an empty string for a bare file name.
        Dim ret As String = FileName

        Try
            ret = System.IO.Path.GetDirectoryName(FileName)

        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("GetDirectoryNameWithoutFilename " & FileName, ex)

        End Try
        Return ret
    End Function

    ''' <summary>Give back the file extension only e.g. "txt"
    ''' </summary>
    Public Shared Function GetFileNameExtensionOnly(ByVal FileName As String) As String
        Dim ret As String = ""
        Dim tmp As String
        ' Any failure, including a Nothing name, gives an empty string and is not logged.
        Try
            tmp = GetFileNameWithoutPath(FileName)
            If tmp.Contains(".") Then
                ' InStrRev gives the 1-based position of the last dot, which as a 0-based
                ' Substring index starts just after it. Example: "report.tar.gz" has its last dot
                ' at 11, so "gz" is returned; "file." returns an empty string.
                ret = tmp.Substring(InStrRev(tmp, "."))
            End If

        Catch ex As Exception

        End Try
        Return ret

    End Function

    ''' <summary>Gives the File name without directory 
    ''' </summary>
    Public Shared Function GetFileNameWithoutPath(ByVal FileName As String) As String
        Dim ret As String = FileName

        Try
            ret = System.IO.Path.GetFileName(FileName)

        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("GetFileNameWithoutPath " & FileName, ex)
        End Try
        Return ret

    End Function

    ''' <summary>gibt das Basisverzeichnis des aktuellen Domaines zurück 
    ''' </summary>
    Public Shared Function GetActualDirectory() As String
        ' Folder the application domain was started from, which does not change when the working
        ' directory does.
        Return System.Threading.Thread.GetDomain.BaseDirectory
    End Function

    ''' <summary>Löscht Dateien über Wildcards
    ''' </summary>
    Public Shared Sub DeleteWithWildcards(ByVal DirectoryName As String, ByVal SearchMask As String)
        Dim FileName As String
        Dim output() As String
        ' Directory.GetFiles throws when the folder is missing, and that is not caught here.
        ' Failures on single files are logged by Delete, and the remaining files are still tried.
        output = IO.Directory.GetFiles(DirectoryName, SearchMask)
        For Each FileName In output
            Delete(FileName)
        Next
    End Sub

    ''' <summary>Deleting File
    ''' </summary>
    Public Shared Function Delete(ByVal FileName As String, Optional ReportException As Boolean = True) As Boolean
        Dim ret As Boolean = False
        Try
            IO.File.Delete(FileName)
            ret = True
        Catch ex As Exception
            Dim fehlertext As String
            fehlertext = "Delete " & FileName
            If ReportException = True Then
                NLog.LogManager.GetCurrentClassLogger.ErrorException(fehlertext, ex)
            End If
        End Try
        Return ret
    End Function
    ''' <summary>Give back if file exists
    ''' </summary>
    Public Shared Function Exists(ByVal FileName As String) As Boolean
        Return IO.File.Exists(FileName)
    End Function

    ''' <summary>Liefert den Verzeichnis Inhalt im angegeben Ordner zurück. Searchmask gibt die gesuchten Dateien für die suche vor
    ''' </summary>
    Public Shared Function GetDirectoryContent(ByVal DirectoryName As String, ByVal Searchmask As String) As String()
        Dim output As String()
        output = Nothing
        ' A missing folder gives Nothing, not an empty array.
        If IO.Directory.Exists(DirectoryName) = True Then
            output = IO.Directory.GetFiles(DirectoryName, Searchmask)
        End If
        Return output
    End Function

    ''' <summary>Helper to combine 
    ''' </summary>
    Public Shared Function CombinePaths(ByVal Path1 As String, ByVal Path2 As String) As String
        Return IO.Path.Combine(Path1, Path2)
    End Function
    ''' <summary>Its not a visual basic functionin, but the existing functions copy, save or what ever need a complete file name including path. 
    ''' BuildCompleteFileName builds the complete filename from path and filename.
    ''' This can be used in a complete programm to be independent in cases where the filename system changes (e.d. change directory, change of the complete name scheme)
    ''' </summary>
    Public Shared Function BuildCompleteFileName(ByVal Path As String, ByVal Filename As String) As String
        ' An empty Path returns Filename unchanged and a Nothing Path throws. A path of only
        ' spaces is trimmed after this check and yields "/" & Filename.
        If Path.Length = 0 Then
            Return Filename
        End If
        Path = Trim(Path).Replace(vbCrLf, "")
        ' Separators become "/" and one trailing slash is dropped. Example: "etc\conf\" and
        ' "app.ini" give "etc/conf/app.ini".
        Path = Path.Replace("\", "/")
        If Path.EndsWith("/") = True Then
            Path = Mid(Path, 1, Len(Path) - 1)
        End If
        Return Path & "/" & Filename
    End Function

    ''' <summary>Checks the existens of directory and create Directories if there is no directory path of the given path
    ''' any directory in the hole path will be constructed if it doesn´t exist
    ''' </summary>
    Public Shared Sub CheckDir(ByVal path As String)
        Dim dirInfo As DirectoryInfo
        Dim teil_pfad As String
        Dim num As Integer
        Dim string_parts() As String
        Dim anzahl As Integer
        Dim i As Integer
        Dim outmsg As String

        ' A doubled backslash, as at the start of a UNC path, is masked as "&&" so the split below
        ' does not break it into empty parts, and is restored as each partial path is built.
        ' Example: "\\srv\share\dir" gives the parts "&&srv", "share" and "dir", then checks
        ' "\\srv\share" and "\\srv\share\dir".
        path = path.Replace("\\", "&&")
        path = path.Replace("/", "\")
        string_parts = Split(path, "\")
        anzahl = string_parts.Length
        i = 1
        num = 0
        teil_pfad = string_parts(num)
        ' The first part, such as a drive "C:" or a server name, is never checked itself; each
        ' longer prefix is. A level that fails is logged, and the loop still tries the deeper
        ' levels.
        While anzahl > i
            teil_pfad = teil_pfad & "\" & string_parts(i)
            teil_pfad = teil_pfad.Replace("&&", "\\")
            dirInfo = New DirectoryInfo(teil_pfad)
            If dirInfo.Exists = False Then
                Try
                    IO.Directory.CreateDirectory(teil_pfad)
                    outmsg = "Directory " & teil_pfad & " was not there. Try to create it"
                Catch Ex As Exception
                    outmsg = "CheckDir: Can not create directory " & teil_pfad
                    NLog.LogManager.GetCurrentClassLogger.ErrorException(outmsg, Ex)
                End Try
            End If
            i = i + 1
        End While


    End Sub

    ''' <summary>Initialize a file instance
    ''' </summary>
    Public Sub New(Optional ByVal filename As String = "", Optional ByVal iomode As FileOpenMode = FileOpenMode.Read, Optional ByVal iotype As FileType = FileType.Binary, Optional ByVal Encode As System.Text.Encoding = Nothing)

        'immediately open file if possible
        If (filename.Length > 0) Then
            ' Read mode opens only an existing file, so a missing file leaves the instance
            ' unopened without a log entry and callers check IsOpen. Write and Create always try
            ' to open.
            If ((iomode = FileOpenMode.Create) Or (iomode = FileOpenMode.Write) Or ((iomode = FileOpenMode.Read) And Exists(filename) = True)) Then
                Me.Open(filename, iomode, iotype, Encode)
            End If
        End If
    End Sub

    ''' <summary>Find out whether File is open
    ''' </summary>
    ''' <returns>true if file is open, else false</returns>
    Public Function IsOpen() As Boolean
        Return m_is_open
    End Function

    ''' <summary>Close the File
    ''' </summary>
    ''' <remarks>
    ''' If file is not open, nothing happens.
    ''' </remarks>
    Public Sub Close()
        ' Calling Close on a never-opened instance is silent; after a failed Open m_file is
        ' already set, so an info entry is written.
        If (Not m_is_open) Then
            If (m_file.Length > 0) Then
                ErrorString = "Tried to close file which is not open: " + m_file
                LogManager.GetCurrentClassLogger.Info(ErrorString)
                Exit Sub
            Else
                'user may call Close() even if file is not open
                Exit Sub
            End If

        End If

        Try
            ' Only the FileStream is closed; the readers and writers stay referenced but sit on
            ' the closed stream. Text writers run with AutoFlush, so no text is held back in them.
            m_stream.Close()
            m_stream = Nothing
            m_is_open = False
        Catch ex As Exception
            ErrorString = "Error Closing File failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
        End Try
    End Sub

    ''' <summary>Write ending with a CrLf
    ''' </summary>
    Public Sub WriteLine(ByVal i As Long)
        WriteLine(CType(i, String))
    End Sub
    ''' <summary>Write ending with a CrLf
    ''' </summary>
    Public Sub WriteLine(ByVal str As String)
        Try
            If (m_type <> FileType.Text) Then
                ErrorString = "WriteLine only valid on streams opened in text-mode " + m_file
                LogManager.GetCurrentClassLogger.Error(ErrorString)
                Exit Sub
            End If
            m_textwriter.WriteLine(str)

        Catch ex As Exception
            ErrorString = "Error Writing File" & m_file & "failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
        End Try
    End Sub
    Public Function ReadAllLines() As List(Of String)
        Dim one As String
        Dim ret As New List(Of String)
        If IsOpen() = True And m_type = FileType.Text Then
            ' Ends when ReadLine returns Nothing at end of file or on a read error; if the file is
            ' not open in text mode the list stays empty.
            Do
                one = ReadLine()
                If one IsNot Nothing Then
                    ret.Add(one)
                End If
            Loop While one IsNot Nothing
        End If
        Return ret
    End Function

    ''' <summary>Read ending with a CrLf 
    ''' </summary>
    ''' <remarks>Returns Nothing at end of file or on a read error, and an empty string when not open in text mode</remarks>
    Public Function ReadLine() As String
        ' This empty default is returned when the file is not open or is in binary mode, so these
        ' cases differ from end of file, which gives Nothing.
        Dim str As String = ""
        Try
            If (Not IsOpen()) Then
                ErrorString = "Try to read Line from File:" + m_file + " but file is not open"
                LogManager.GetCurrentClassLogger.Info(ErrorString)
                Return str
            End If
            If (m_type <> FileType.Text) Then
                ErrorString = "ReadLine only valid on streams opened in text-mode" + m_file
                LogManager.GetCurrentClassLogger.Error(ErrorString)
                Return str
            End If
            str = m_textreader.ReadLine()

        Catch ex As Exception
            ErrorString = "Error Reading File" & m_file & "failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
            str = Nothing
        End Try
        Return str
    End Function


    ''' <summary>Write directly from memory to file
    ''' </summary>
    Public Sub WriteBlock(ByVal ptr() As Byte, ByVal len As Integer)
        Try

            If (m_type <> FileType.Binary) Then
                ErrorString = "WriteBlock only valid on streams opened binary" + m_file
                LogManager.GetCurrentClassLogger.Error(ErrorString)
                Exit Sub
            End If
            ' Writes the first len bytes of ptr; a len larger than ptr throws and is logged.
            m_writer.Write(ptr, 0, len)

        Catch ex As Exception
            ErrorString = "Error Writing Block" & m_file & "failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
        End Try
    End Sub

    ''' <summary>Read from file to memory
    ''' </summary>
    Public Sub ReadBlock(ByRef ptr() As Byte, ByVal start As Integer, ByVal len As Integer)

        If (m_type <> FileType.Binary) Then
            ErrorString = "ReadBlock only valid on streams opened binary" + m_file
            LogManager.GetCurrentClassLogger.Error(ErrorString)
            Exit Sub
        End If
        Try
            ' ptr must hold at least start + len bytes. Near end of file fewer than len bytes can
            ' arrive; the count is not passed back and the rest of the range keeps its old
            ' contents.
            m_reader.Read(ptr, start, len)

        Catch ex As Exception
            ErrorString = "Error in Readblock" & m_file & "failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
        End Try
    End Sub

    Public Function GetFileName() As String
        Return m_file

    End Function

    ''' <summary>Get size of file
    ''' </summary>
    ''' <returns>Reports current size of file in bytes</returns>
    Public Function size() As Long
        Dim ret As Long = 0
        ' Returns 0 and logs when no file is open.
        If (m_is_open) Then
            ' The stream serves every mode; a reader exists only in Read mode.
            ret = m_stream.Length
        Else
            ErrorString = "not open" & m_file
            LogManager.GetCurrentClassLogger.Error(ErrorString)
        End If
        Return ret
    End Function

    ''' <summary>OpenFiles
    ''' </summary>
    Public Enum FileOpenMode
        Read
        ''' <summary>
        ''' Opens with OpenOrCreate: an existing file is not truncated and writing starts at offset
        ''' 0, so older bytes beyond the new content remain.
        ''' </summary>
        Write
        ''' <summary>
        ''' Creates missing folders and truncates an existing file.
        ''' </summary>
        Create

    End Enum
    ''' <summary>Type of the file
    ''' </summary>
    Public Enum FileType
        [Text]
        [Binary]
    End Enum
    ''' <summary>open the file given by filename
    ''' </summary>
    Public Sub Open(ByVal Filename As String, ByVal Mode As FileOpenMode, Optional ByVal Type As FileType = FileType.Binary, Optional ByVal Encode As System.Text.Encoding = Nothing)

        'Replace all Slashes
        Filename = Filename.Replace("/", "\")
        Try
            ' Without an encoding the system ANSI code page is used, both for text and for strings
            ' in BinaryReader and BinaryWriter.
            If Encode Is Nothing Then Encode = System.Text.Encoding.Default
        Catch ex As Exception

        End Try
        Try
            m_file = Filename
            ' A previously open file is closed before the new one is opened; if the new open
            ' fails, the instance is left closed.
            If m_is_open = True Then
                Close()
            End If
        Catch ex As Exception
            ErrorString = "Problems by closing" & Filename & "failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
        End Try


        'copy modes to internal variables
        Try
            Me.m_mode = Mode
            Me.m_type = Type
        Catch ex As Exception
            ErrorString = "Unknown FileMode for opening " & Filename & "failed with Error" & ex.ToString
            LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)

        End Try


        Select Case Mode
            'now open files
            Case FileOpenMode.Read

                'convert modes to framework modes
                Try
                    m_stream = New FileStream(Filename, FileMode.Open, FileAccess.Read)
                    ' A type other than Text or Binary opens the stream but leaves m_is_open
                    ' False.
                    Select Case (Type)
                        Case FileType.Binary
                            m_reader = New BinaryReader(m_stream, Encode)
                            m_is_open = True
                        Case FileType.Text

                            m_textreader = New StreamReader(m_stream, Encode)
                            m_is_open = True
                        Case Else

                    End Select

                Catch ex As Exception
                    ErrorString = "Can't open " & Filename & " for reading failed with Error" & ex.ToString
                    LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
                    Exit Sub
                End Try

            Case FileOpenMode.Write
                Try
                    m_stream = New FileStream(Filename, FileMode.OpenOrCreate, FileAccess.Write)
                    Select Case Type
                        Case FileType.Binary
                            m_writer = New BinaryWriter(m_stream, Encode)
                            m_is_open = True
                        Case FileType.Text
                            m_textwriter = New StreamWriter(m_stream, Encode)
                            ' Every line reaches the file at once, which is why Close only needs
                            ' to close the FileStream.
                            m_textwriter.AutoFlush = True
                            m_is_open = True
                    End Select

                Catch ex As Exception
                    ErrorString = "Can't open " & Filename & " for writing failed with Error" & ex.ToString
                    LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
                    Exit Sub
                End Try

            Case FileOpenMode.Create
                Try
                    ' FileMode.Create does not create folders, so the directory chain is made
                    ' first. A bare file name gives an empty directory and nothing is created.
                    Dim directory As String = GetDirectoryNameWithoutFilename(Filename)
                    CheckDir(directory)

                    m_stream = New FileStream(Filename, FileMode.Create, FileAccess.Write)
                    Select Case Type
                        Case FileType.Binary
                            m_writer = New BinaryWriter(m_stream, Encode)
                            m_is_open = True
                        Case FileType.Text
                            m_textwriter = New StreamWriter(m_stream, Encode)
                            m_textwriter.AutoFlush = True
                            m_is_open = True
                    End Select

                Catch ex As Exception
                    ErrorString = "Can't open " & Filename & " for create failed with Error" & ex.ToString
                    LogManager.GetCurrentClassLogger.ErrorException(ErrorString, ex)
                    Exit Sub
                End Try

            Case Else
                ErrorString = "Unknown FileOpenMode for opening " & Filename
                LogManager.GetCurrentClassLogger.Error(ErrorString)
        End Select

    End Sub


End Class
