' SqlServerStub - a stand-in for Microsoft SQL Server, written for this project's tests and start.
' It is not SQL Server and holds no part of it. It listens on 127.0.0.1, speaks as much TDS 7.4 as
' System.Data.SqlClient (under Mono) needs for the suite's own statements, and runs the statements
' on SQLite (Mono.Data.Sqlite over libsqlite3): one SQLite file per database in the data folder,
' plus master.sqlite, which keeps the databases, the logins and the database users.
'
' Start:  mono SqlServerStub.exe <port> <datafolder> <adminuser> <adminpassword> [-v]
'         -v (or the environment variable SQLSERVERSTUB_TRACE=1) prints every request to stderr.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Program

    Public Trace As Boolean = False
    Private ReadOnly LogGate As New Object

    Public Sub Log(ByVal text As String)
        SyncLock LogGate
            Console.Error.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") & " " & text)
        End SyncLock
    End Sub

    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.Error.WriteLine("usage: mono SqlServerStub.exe <port> <datafolder> <adminuser> <adminpassword> [-v]")
            Return 2
        End If
        Dim port As Integer
        If Not Integer.TryParse(args(0), port) OrElse port < 1 OrElse port > 65535 Then
            Console.Error.WriteLine("SqlServerStub: bad port " & args(0))
            Return 2
        End If
        Trace = (args.Length > 4 AndAlso args(4) = "-v") OrElse Environment.GetEnvironmentVariable("SQLSERVERSTUB_TRACE") = "1"

        Dim folder As String = Path.GetFullPath(args(1))
        Directory.CreateDirectory(folder)
        Catalog.Init(folder, args(2), args(3))

        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SqlServerStub listening on 127.0.0.1:" & port & ", data in " & folder)
        Console.Out.Flush()
        Dim spid As Integer = 50
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            spid += 1
            If spid > 30000 Then spid = 51
            Dim session As New TdsSession(client, spid)
            Dim worker As New Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Function

End Module
