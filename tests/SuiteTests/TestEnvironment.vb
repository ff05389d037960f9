''' <summary>
''' What the tests share: the stand-ins that the test command starts, a scratch folder per test
''' that is also the working folder, and SqlExport.exe started as a user starts it.
''' </summary>
Public Class TestEnvironment
    Implements IDisposable

    Public Const SqlServer As String = "127.0.0.1,14333"
    Public Const SqlUser As String = "sa"
    Public Const SqlPassword As String = "Stand-in-1"
    Public Const LicencePort As Integer = 14301

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "suite-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly m_OldFolder As String = Environment.CurrentDirectory

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Environment.CurrentDirectory = Folder
    End Sub

    ''' <summary>Writes a file below the scratch folder, creating its folders.</summary>
    Public Function WriteFile(ByVal RelativeName As String, ByVal Text As String) As String
        Dim FullName As String = Path.Combine(Folder, RelativeName)
        Directory.CreateDirectory(Path.GetDirectoryName(FullName))
        File.WriteAllText(FullName, Text)
        Return FullName
    End Function

    ''' <summary>A port on 127.0.0.1 where nothing listens.</summary>
    Public Shared Function FreePort() As Integer
        Dim Listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        Listener.Start()
        FreePort = CType(Listener.LocalEndpoint, Net.IPEndPoint).Port
        Listener.Stop()
    End Function

    ''' <summary>A database name no other test uses.</summary>
    Public Shared Function NewDatabaseName() As String
        Return "t" & Guid.NewGuid.ToString("N").Substring(0, 12)
    End Function

    ''' <summary>Runs SqlExport.exe in the scratch folder with the given words and waits for its end.</summary>
    Public Function RunSqlExport(ByVal ParamArray Words() As String) As Integer
        Dim Start As New ProcessStartInfo("mono", """" & New Uri(GetType(SqlExport.MainWindow).Assembly.CodeBase).LocalPath & """ " & String.Join(" ", Words))
        Start.WorkingDirectory = Folder
        Start.UseShellExecute = False
        Using Program As Process = Process.Start(Start)
            If Not Program.WaitForExit(90000) Then
                Program.Kill()
                Throw New TimeoutException("SqlExport did not end: " & String.Join(" ", Words))
            End If
            Return Program.ExitCode
        End Using
    End Function

    Public Function ReadLog() As String
        Dim LogName As String = Path.Combine(Folder, "var/log/posexport.log")
        Return If(File.Exists(LogName), File.ReadAllText(LogName), "")
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Environment.CurrentDirectory = m_OldFolder
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
