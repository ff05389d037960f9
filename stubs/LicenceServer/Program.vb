' Stand-in for the licence server that TDongle.ReadDongleInfo asks over TNetSocket. No real
' licence server can be had here, so this one always refuses: it reads each request framed by
' Chr(5) ... Chr(6), answers with an empty frame and closes the connection. It never sends
' counters or options.
' Start: mono LicenceServerStub.exe <port>   (listens on 127.0.0.1 only)
Imports System.Net
Imports System.Net.Sockets

Module Program
    Private Const STX As Integer = 5
    Private Const ETX As Integer = 6

    Sub Main(ByVal args() As String)
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Listener.Start()
        Console.WriteLine("licence server stand-in on 127.0.0.1:" & args(0) & ", refusing every request")
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Try
                    Dim Stream As NetworkStream = Client.GetStream()
                    Stream.ReadTimeout = 5000
                    Dim Started As Boolean = False
                    Dim One As Integer
                    Do
                        One = Stream.ReadByte()
                        If One = STX Then Started = True
                    Loop Until One = -1 OrElse (Started AndAlso One = ETX)
                    Stream.Write(New Byte() {STX, ETX}, 0, 2)
                Catch ex As Exception
                    Console.WriteLine("request dropped: " & ex.Message)
                End Try
            End Using
        Loop
    End Sub
End Module
