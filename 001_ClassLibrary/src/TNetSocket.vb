Imports System.Net
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports NLog


''' <summary>
''' Connects lazily: the client, stream, reader and writer are created on first use and share one
''' NetworkStream. DestinationIp and DestinationPort must be set before the first send or receive.
''' </summary>
Public Class TNetSocket

    ' Eigenschaften zum senden und emfangen von der Scalestation
    '
    ' für die Netzwerkkommunikation brauchen wir eine ZielIP und einen Zielport

    'Zum Empfangen einer TCP-Verbindung denötigen wir
    '
    'eine stream-Variable, über die wir verknüpft sind
    Private m_stream As NetworkStream = Nothing
    'einen Streamwriter und Reader, zum lesen und schreiben ins Netzwerk
    Private m_streamw As StreamWriter = Nothing
    Private m_streamr As StreamReader = Nothing
    'eine Lokale Tcpverbindung in der ClientVariable abgespeichert, 
    Private m_Client As TcpClient = Nothing

    'Timeout bei lesen, kann von aussen gesetzt werden
    Private m_timeout As Double = 3

#Region "Ermitteln meiner lokalen IP-Adresse und Standard-Grundeinstellungen, die aber änderbar sein muessen"

    Function GetLocalIPs(Optional ByVal GenerateIP As Boolean = False) As String()
        Dim hostName As String = SystemInformation.ComputerName
        Dim AddressList As Array
        Dim IPS() As String
        Dim p As IPAddress
        Dim iPS_ix As Integer

        Try
            'ermitteln der Listen aller IP-Adressen

            AddressList = Dns.GetHostEntry(hostName).AddressList
            If AddressList.Length > 0 Then
                ReDim IPS(AddressList.Length - 1)
                For iPS_ix = 0 To AddressList.Length - 1

                    p = CType(AddressList.GetValue(iPS_ix), IPAddress)
                    IPS(iPS_ix) = p.ToString
                Next
                Return IPS
            End If
        Catch ex As Exception

        End Try

        ReDim IPS(0)
        If GenerateIP Then
            'Bei 0 gibts wohl keine Netzwerkconnection... raten was los ist
            IPS(0) = "192.168.1.1"
        Else
            IPS(0) = "0.0.0.0"
        End If

        Return IPS


    End Function

    Function GetLocalIP(Optional ByVal GenerateIP As Boolean = False) As String
        Dim hostName As String = SystemInformation.ComputerName
        Dim AddressList As Array
        Dim p As IPAddress
        Dim iPS_ix As Integer

        Try
            'ermitteln der Listen aller IP-Adressen

            AddressList = Dns.GetHostEntry(hostName).AddressList
            If AddressList.Length > 0 Then
                For iPS_ix = 0 To AddressList.Length - 1
                    p = CType(AddressList.GetValue(iPS_ix), IPAddress)
                    ' Takes the first IPv4 address other than 0.0.0.0. An address containing ":"
                    ' is IPv6.
                    If p.ToString <> "0.0.0.0" AndAlso Not p.ToString.Contains(":") Then
                        Return p.ToString
                    End If

                Next
            End If
        Catch ex As Exception

        End Try


        If GenerateIP Then
            'Bei 0 gibts wohl keine Netzwerkconnection... raten was los ist
            Return "127.0.0.1"

        Else
            Return "0.0.0.0"
        End If

    End Function
#End Region

#Region "Herstellen und verwenden der Verbindung über Sockets"


    Private ReadOnly Property InternalClient() As TcpClient
        Get
            If m_Client Is Nothing Then
                ' The constructor connects at once and throws if the station cannot be reached.
                m_Client = New TcpClient(DestinationIp, DestinationPort)
            End If
            If Not m_Client.Connected Then
                ' The message box is modal, and the client is returned anyway.
                MsgBox("Achtung: Verbindung zu Server nicht oder nicht mehr da")
            End If
            Return m_Client
        End Get
    End Property
    Private ReadOnly Property InternalNetworkStream() As NetworkStream
        Get
            If m_stream Is Nothing Then
                m_stream = InternalClient.GetStream
            End If
            Return m_stream
        End Get
    End Property
    '
    'readonly fürs Lesen von Socket
    '
    Private ReadOnly Property InternalStreamReader() As StreamReader
        Get
            If m_streamr Is Nothing Then
                m_streamr = New StreamReader(InternalNetworkStream)
                ' The timeout is set on the shared NetworkStream, so it also limits reads in
                ' ReceiveNewSocket.
                m_streamr.BaseStream.ReadTimeout = 1000
            End If
            Return m_streamr
        End Get
    End Property

    '
    'Notwendig fürs schreiben auf den Stream der Verbindung
    '
    Private ReadOnly Property InternalStreamWriter() As StreamWriter
        Get
            If m_streamw Is Nothing Then
                ' StreamWriter writes UTF-8 without a byte order mark.
                m_streamw = New StreamWriter(InternalNetworkStream)
                m_streamw.BaseStream.WriteTimeout = 1000
            End If
            Return m_streamw
        End Get
    End Property

    '
    'An eine KasseConnection einen String senden
    '
    Public Function SendSocket(ByVal SendMessage As String) As Boolean
        Dim ReturnValue As Boolean = False

        Try
            ' WriteLine appends CR LF after the message.
            InternalStreamWriter.WriteLine(SendMessage)

            'die daten müssen wir flushen.... die bleiben sonst im puffer hängen
            InternalStreamWriter.Flush()
            ReturnValue = True
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger().ErrorException("Error in SendSocket" & SendMessage, ex)

        End Try
        Return ReturnValue
    End Function
    '
    ' fehlerprävention...
    '
    Public Sub ResetSocket()
        'wenn wir noch eine Verbindung zur Kasse haben, schliessen wir sie... auch clear anderer variablen.... mal schaun ob es hilft
        If m_Client IsNot Nothing Then
            m_Client.Close()
            m_Client = Nothing
        End If
        m_streamr = Nothing
        m_streamw = Nothing
        m_stream = Nothing

    End Sub
    '
    'Von der Kasse einen String lesen
    '
    Public Function ReceiveOldSocket() As String
        Dim ReturnValue As String = ""
        Dim AktIX As Integer
        ' Only Buffer(0) is used.
        Dim Buffer(1024) As Char
        Dim Ende As Boolean
        'wir lesen erst mal so lange, bis wir nichts mehr lesen können (BOF), oder ein TimeOUt auftritt
        Try

            AktIX = 0
            Dim Beginn As Boolean = False
            Ende = False
            Do
                'Zeichenweise lesen... und auf das Endezeichen Chr(6) warten 

                ' Nothing read means the peer closed the connection.
                If InternalStreamReader.Read(Buffer, 0, 1) = 0 Then Exit Do
                ' AktIX counts every read, skipped and marker characters included, so at most 1001
                ' characters are read.
                AktIX += 1
                If Not Beginn Then
                    If Buffer(0) = Chr(5) Then
                        Beginn = True
                    End If
                ElseIf Buffer(0) = Chr(6) Then
                    Ende = True

                Else 'sonst zu unserem Receive string hinzufügen
                    'Chr(0) als Zeichen gibts nicht.. Sollte auch nie vorkommen.
                    ReturnValue &= Buffer(0)
                End If

            Loop Until Ende Or AktIX > 1000
        Catch ex As Exception

        End Try

        Return ReturnValue


    End Function

    ''' <summary>
    ''' Seconds to wait for the first data in ReceiveNewSocket. The 1000 ms stream timeouts are
    ''' separate.
    ''' </summary>
    Public Property TimeOut() As Double
        Get
            Return m_timeout
        End Get
        Set(ByVal value As Double)
            m_timeout = value
        End Set
    End Property

    Public Function ReceiveNewSocket() As String

        Dim ReturnValue As String = ""
        Dim ByteArray(-1) As Byte
        Dim ByteBuffer(8191) As Byte
        Dim NumBytesRead As Integer = -1 'we haven't read anything
        Dim NetStr As System.Net.Sockets.NetworkStream
        NetStr = CType(InternalStreamReader.BaseStream, NetworkStream)
        Dim Waited As Single = 0
        Try
            ' Polls every 100 ms. With the default 3, the wait ends after about 30 rounds.
            Do While Not NetStr.DataAvailable And Waited < TimeOut
                Thread.Sleep(100) ' Wait 100 ms
                Waited = Waited + 0.1
            Loop
            If Waited >= TimeOut Then
                NLog.LogManager.GetCurrentClassLogger().Error("Timeout in ReceiveNewSocket")

                Return ""
            End If

            Do
                NumBytesRead = NetStr.Read(ByteBuffer, 0, ByteBuffer.Length)
                ' Trims the buffer to the bytes actually read, so Array.Copy takes only those.
                ReDim Preserve ByteBuffer(NumBytesRead - 1)
                ' Grows the result by the bytes read. After reading 300 bytes into an empty array,
                ' its length is 300 and the copy starts at 300 - 300 = 0.
                ReDim Preserve ByteArray(ByteArray.Length + NumBytesRead - 1)
                Array.Copy(ByteBuffer, 0, ByteArray, ByteArray.Length - NumBytesRead, ByteBuffer.Length)

                'get ready for another go at reading the stream
                ReDim ByteBuffer(8191)
                ' The whole array is decoded on each pass, so a UTF-8 character split across two
                ' reads comes out whole. Reading stops once the text contains the closing
                ' "</fortythreedataexchange>" tag, or when the peer has closed the connection.
                ReturnValue = System.Text.Encoding.UTF8.GetString(ByteArray)
            Loop Until ReturnValue.Contains("</fortythreedataexchange>") Or NumBytesRead = 0
        Catch ex As Exception
            ' A read timeout lands here, and the text decoded so far is returned.
            NLog.LogManager.GetCurrentClassLogger().ErrorException("Error in ReceiveNewSocket", ex)
        End Try

        Return ReturnValue
    End Function

#End Region

    ''' <summary>
    ''' A change takes effect only when a new TcpClient is created.
    ''' </summary>
    Public Property DestinationIp() As String
        Get
            Return m_DestinationIp
        End Get
        Set(ByVal value As String)
            m_DestinationIp = value
        End Set
    End Property

    Public Property DestinationPort() As Integer
        Get
            Return m_DestinationPort
        End Get
        Set(ByVal value As Integer)
            m_DestinationPort = value
        End Set
    End Property

    Private m_DestinationIp As String
    Private m_DestinationPort As Integer

End Class
