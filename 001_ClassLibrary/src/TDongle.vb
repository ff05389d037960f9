''' <summary>
''' Queries a dongle server over a socket for licence data and keeps the result in one
''' DongleInfoClass instance. ReadDongleInfo builds a five-field request with BuildMessage, encrypts
''' it with the Gost string cipher, frames it between STX and ETX and sends it. The encrypted reply
''' is decrypted and passed to ParseReturnTelegramm, which writes counters, option bit masks, the
''' serial number and the creation date into m_DongleInfo. The same info object is reused across
''' reads, so values absent from a reply keep their earlier contents. Setting DongleServerIp resets
''' the port to 4301, so a custom port must be set after the IP.
''' </summary>
Public Class TDongle

    Private Socket As TNetSocket = New TNetSocket
    Private Crypt As New TCryptString.Gost

    ''' <summary>
    ''' These control characters act as delimiters: TRENNER splits the top-level fields, TRENNER2
    ''' splits the key/value pairs inside the fifth field, and EOT separates a key from its value,
    ''' while STX and ETX frame the encrypted request.
    ''' </summary>
    Private TRENNER As Char = Chr(2)
    Private TRENNER2 As Char = Chr(3)
    Private EOT As Char = Chr(4)
    Private STX As Char = Chr(5)
    Private ETX As Char = Chr(6)

    Private m_DongleInfo As DongleInfoClass = New DongleInfoClass
    Public ReadOnly Property DongleInfo() As DongleInfoClass
        Get
            Return m_DongleInfo
        End Get
    End Property

    Public Property DongleServerIp() As String
        Get
            Return Socket.DestinationIp
        End Get
        Set(ByVal aIp As String)
            Socket.DestinationIp = aIp
            ' Every IP assignment resets the port to 4301, so a custom port has to be assigned
            ' afterwards.
            Socket.DestinationPort = 4301
        End Set
    End Property

    Public Property DongleServerPort() As Integer
        Get
            Return Socket.DestinationPort
        End Get
        Set(ByVal aPort As Integer)
            Socket.DestinationPort = aPort
        End Set
    End Property

    Public Function ReadDongleInfo(ByVal ServerIp As String, Optional ByVal ServerPort As Integer = 4301) As Boolean
        ' The IP is set before the port because the IP setter overwrites the port with 4301.
        DongleServerIp = ServerIp
        DongleServerPort = ServerPort
        Return ReadDongleInfo()
    End Function


    Private Sub ParseReturnTelegramm(ByVal Telegramm As String)
        Dim index As Integer
        Dim indexstring As String

        Dim anzahlFelder As Integer
        Dim fields() As String
        Dim fields2() As String
        Dim fields3() As String
        Dim Feld As String
        Dim key As String
        Dim wert As String

        ' A reply is parsed only when it splits into exactly five fields; otherwise m_DongleInfo
        ' stays unchanged.
        anzahlFelder = 5
        fields = Telegramm.Split(TRENNER)
        If fields.Length = anzahlFelder Then
            fields2 = fields(4).Split(TRENNER2)
            For Each Feld In fields2
                fields3 = Feld.Split(EOT)
                If fields3.Length = 2 Then
                    key = fields3(0)
                    wert = fields3(1)
                    ' Keys match case-insensitively, and the text from the fourth character gives
                    ' a one-based slot: "cnt3" gives index 2 (HotelRooms), while "cnt10" gives 9
                    ' and is ignored because CounterValue has nine slots, 0 to 8.
                    If key.ToLower.StartsWith("cnt") Then
                        indexstring = Mid(key, 4)
                        ' A non-numeric suffix or value throws here; ReadDongleInfo catches it and
                        ' returns False, and fields already stored from this reply remain set.
                        index = CInt(indexstring) - 1
                        If index >= 0 AndAlso index < m_DongleInfo.CounterValue.Length Then
                            m_DongleInfo.CounterValue(index) = CInt(wert)
                        End If
                    End If
                    If key.ToLower.StartsWith("opt") Then
                        indexstring = Mid(key, 4)
                        index = CInt(indexstring) - 1
                        ' OptionValue has eight slots, so only "opt1" through "opt8" are stored
                        ' and other indexes are dropped.
                        If index >= 0 AndAlso index < m_DongleInfo.OptionValue.Length Then
                            m_DongleInfo.OptionValue(index) = CInt(wert)
                        End If
                    End If
                    If key.ToLower = "serial" Then
                        m_DongleInfo.DongleNr = CInt(wert)
                    End If
                    If key.ToLower = "created" Then
                        m_DongleInfo.CreateDateString = wert
                    End If
                End If
            Next
        End If
    End Sub

    Private Function BuildMessage(ByVal str As String) As String
        Dim result As String = ""
        ' The request number is the current millisecond, 0 to 999, and it is repeated after the
        ' EOT at the end of the message.
        Dim uniquenr As Integer = Now.Millisecond
        Dim aReplyToIp As String = Socket.GetLocalIP(False)
        ' The request has the same five-field shape the parser expects: number, local reply IP,
        ' server IP, command, and a trailing "dummy" field.
        result = CStr(uniquenr) & TRENNER & aReplyToIp & TRENNER & DongleServerIp & TRENNER & str & TRENNER & "dummy" & EOT & uniquenr
        Return result
    End Function

    Public Function ReadDongleInfo() As Boolean
        Dim returncode As Boolean = False
        Dim msg As String
        Dim crypted As String
        Dim cryptedReturn As String

        msg = "read"
        Try
            msg = BuildMessage(msg)
            crypted = Crypt.CryptString(msg, Nothing)
            ' Returns True once a reply has been received, decrypted and parsed, even if the reply
            ' did not match the expected layout and set nothing; any exception along the way
            ' yields False.
            If Socket.SendSocket(STX & crypted & ETX) Then
                cryptedReturn = Socket.ReceiveOldSocket()
                msg = Crypt.DeCryptString(cryptedReturn, Nothing)
                ParseReturnTelegramm(msg)
                returncode = True
            End If
        Catch ex As Exception

        End Try
        Return returncode
    End Function
    ''' <summary>
    ''' Holds the decoded licence data: the numeric accessors read CounterValue slots, and the
    ''' Boolean accessors test bits in OptionValue(0) and OptionValue(1).
    ''' </summary>
    Public Class DongleInfoClass

        Public DongleNr As Integer
        Public CreateDateString As String

        ''' <summary>
        ''' Nine elements, indexes 0 to 8, filled from the keys cnt1 to cnt9.
        ''' </summary>
        Public CounterValue(8) As Integer

        Public OptionValue(7) As Integer

        Public Function TerminalCount() As Integer
            Return CounterValue(0)
        End Function

        Public Function NumberOfMonths() As Integer
            Return CounterValue(1)
        End Function

        Public Function HotelRooms() As Integer
            Return CounterValue(2)
        End Function

        Public Function HandheldCount() As Integer
            Return CounterValue(3)
        End Function

        Public Function Version() As Integer
            Return CounterValue(4)
        End Function
        ''' <summary>
        ''' Each flag tests one bit; for example, OptionValue(0) = 5 is 1 + 4, which makes IsDemo
        ''' and HastStockExchange True.
        ''' </summary>
        Public Function IsDemo() As Boolean
            Return ((OptionValue(0) And 1) <> 0)
        End Function
        Public Function HasClientDatabase() As Boolean
            Return ((OptionValue(0) And 2) <> 0)
        End Function
        Public Function HastStockExchange() As Boolean
            Return ((OptionValue(0) And 4) <> 0)
        End Function
        Public Function HasDispencer() As Boolean
            Return ((OptionValue(0) And 8) <> 0)
        End Function
        Public Function HasOutlets() As Boolean
            Return ((OptionValue(0) And 16) <> 0)
        End Function
        Public Function HasElpay() As Boolean
            Return ((OptionValue(0) And 32) <> 0)
        End Function
        Public Function HasCrystal() As Boolean
            Return ((OptionValue(0) And 64) <> 0)
        End Function
        Public Function HasDevaluater() As Boolean
            Return ((OptionValue(0) And 64) <> 0)
        End Function
        Public Function HasScale() As Boolean
            Return ((OptionValue(1) And 1) <> 0)
        End Function
        Public Function HasTableReservation() As Boolean
            Return ((OptionValue(1) And 2) <> 0)
        End Function
        Public Function HasTrustedIpAdress() As Boolean
            Return ((OptionValue(1) And 4) <> 0)
        End Function
        Public Function HasCrystalDatabaseReports() As Boolean
            Return ((OptionValue(1) And 8) <> 0)
        End Function
        Public Function IsLiteVersion() As Boolean
            Return ((OptionValue(1) And 16) <> 0)
        End Function
        Public Function NeedsLicenceFile() As Boolean
            Return ((OptionValue(1) And 32) <> 0)
        End Function
        Public Function HasInventoryControl() As Boolean
            Return ((OptionValue(1) And 64) <> 0)
        End Function
        Public Function HasInterfaces() As Boolean
            Return ((OptionValue(1) And 128) <> 0)
        End Function
    End Class
End Class
