' Tests of the ClassLibrary helpers as a caller uses them. Each
' test runs in its own temp folder, which is the working directory meanwhile, under de-DE.
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Serialization

''' <summary>
''' Inheriting TestEnvironment gives each test its own Folder and FreePort. xUnit builds a new
''' instance for every test and disposes it afterwards, so the culture switch below applies to each
''' test separately.
''' </summary>
Public Class LibraryTests
    Inherits TestEnvironment

    ''' <summary>
    ''' This field initializer runs before the constructor body changes the culture, so it captures
    ''' the previous culture for Dispose to restore.
    ''' </summary>
    Private ReadOnly OldCulture As CultureInfo = Thread.CurrentThread.CurrentCulture

    Public Sub New()
        ' Under de-DE the comma is the decimal sign and the dot groups thousands. The number and
        ' date assertions below depend on this.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
    End Sub

    Public Overrides Sub Dispose()
        ' The culture is restored before the base class cleans up the folder.
        Thread.CurrentThread.CurrentCulture = OldCulture
        MyBase.Dispose()
    End Sub

    ''' <summary>Decodes the base64 body of the MIME part whose headers contain header.</summary>
    Private Shared Function Base64Part(message As String, header As String) As Byte()
        ' Finds the header, then the first blank line after it, which ends that part's headers; +2
        ' skips both line feeds. It expects text whose carriage returns have already been removed.
        Dim start = message.IndexOf(vbLf & vbLf, message.IndexOf(header)) + 2
        ' The body runs up to the next blank line. Line feeds inside it are removed so the base64
        ' decodes as one string.
        Return Convert.FromBase64String(message.Substring(start, message.IndexOf(vbLf & vbLf, start) - start).Replace(vbLf, ""))
    End Function

    <Fact>
    Public Sub TFile_WritesReadsCopiesMovesAndDeletes()
        ' Backslashes become forward slashes, and the trailing separator of the folder is not
        ' doubled.
        Assert.Equal("var/data/a.txt", TFile.BuildCompleteFileName("var\data\", "a.txt"))
        ' Absolute folders: CheckDir turns "/" into "\", which Mono makes part of a relative name.
        Dim data = Path.Combine(Folder, "var", "data")
        TFile.CheckDir(Path.Combine(Folder, "var", "lock"))
        Assert.True(Directory.Exists(Path.Combine(Folder, "var", "lock")))
        Dim name = Path.Combine(data, "a.txt")
        Dim writer As New TFile(name, TFile.FileOpenMode.Create, TFile.FileType.Text)
        writer.WriteLine("eins")
        writer.WriteLine(2)
        ' size() reports the bytes written so far and already matches the file length before
        ' Close.
        Assert.Equal(New FileInfo(name).Length, writer.size())
        writer.Close()

        ' b.txt already exists with other content, so Copy must overwrite it.
        File.WriteAllText("var/b.txt", "alt")
        Assert.True(TFile.Copy(name, "var/b.txt"))
        ' Move takes b.txt away from var; the File.Exists check below confirms that the source is
        ' gone.
        Assert.True(TFile.Move("var/b.txt", "var/data/c.txt"))
        Dim reader As New TFile("var/data/c.txt", TFile.FileOpenMode.Read, TFile.FileType.Text)
        Assert.Equal({"eins", "2"}, reader.ReadAllLines())
        reader.Close()
        Assert.False(File.Exists("var/b.txt"))
        Assert.True(TFile.Delete(name))
        ' After a.txt is deleted, c.txt is the only text file left in the folder.
        Assert.Equal({"c.txt"}, TFile.GetDirectoryContent("var/data", "*.txt").Select(AddressOf Path.GetFileName))
    End Sub

    <Fact>
    Public Sub TMyIniFile_ReadsChangesAndSavesEntries()
        File.WriteAllLines("app.ini", {"; Kopf", "[EMail]", "Server = mail.example.org ;Kommentar", "Port=25", "Ssl=true", "[Other]", "Port=1"})
        Dim ini As New TMyIniFile

        Assert.True(ini.Load("app.ini"))
        ' RemoveLine(0) drops the header comment line, and the sections are still found
        ' afterwards.
        Assert.True(ini.RemoveLine(0))
        ' A missing key gives the default. The default's type also sets the result type: 7 gives
        ' an Integer, "x" a String, False a Boolean.
        Assert.Equal(7, ini.GetEntryValue("Other", "Fehlt", 7))
        ' Section and key match regardless of case, and the ";Kommentar" suffix is stripped from
        ' the value.
        Assert.Equal("mail.example.org", ini.GetEntryValue("email", "SERVER", "x"))
        Assert.Equal(25, ini.GetEntryValue("EMail", "Port", 0))
        Assert.True(ini.GetEntryValue("EMail", "Ssl", False))
        Assert.Equal("fehlt", ini.GetEntryValue("EMail", "Login", "fehlt"))
        ini.SetEntryValue("EMail", "Port", "587")
        ' An unknown section is added at the end, which is why GetSections later lists Neu last.
        ini.SetEntryValue("Neu", "Key", "Wert")
        Assert.True(ini.Save("copy.ini"))

        Dim copy As New TMyIniFile
        copy.Load("copy.ini")
        Assert.Equal(587, copy.GetEntryValue("EMail", "Port", 0))
        Assert.Equal(1, copy.GetEntryValue("Other", "Port", 0))
        Assert.Equal({"Key=Wert"}, copy.GetSectionContent("Neu"))
        Assert.Equal({"EMail", "Other", "Neu"}, copy.GetSections())
    End Sub

    <Fact>
    Public Sub TConvertClass_ConvertsDatesAndNumbers()
        Dim moment As New DateTime(2024, 3, 5, 7, 8, 9)
        Assert.Equal("05.03.2024 07:08:09", TConvertClass.DateTimeToStr(moment))
        Assert.Equal(New Date(2024, 3, 5), TConvertClass.StringToDate("5.3.2024"))
        ' A time alone is placed on the first day of 1900, the date that StringToTime uses.
        Assert.Equal(New Date(1900, 1, 1, 7, 8, 9), TConvertClass.StringToTime("7:8:9"))
        ' US month-first text with AM still parses under de-DE.
        Assert.Equal(moment, TConvertClass.StringToDateTime("3/5/2024 7:08:09 AM"))
        ' MergeDate combines the date part of the first argument with the time part of the second,
        ' and it gives the same result under en-US.
        Assert.Equal(moment, TConvertClass.MergeDate(New Date(2024, 3, 5), New Date(1900, 1, 1, 7, 8, 9)))
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Assert.Equal(moment, TConvertClass.MergeDate(New Date(2024, 3, 5), New Date(1900, 1, 1, 7, 8, 9)))
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")

        Assert.Equal(42, TConvertClass.ToInt("42"))
        ' Under de-DE "1.234,56" reads the dot as thousands grouping and the comma as the decimal
        ' sign.
        Assert.Equal(1234.56, TConvertClass.ToDbl("1.234,56"))
        Assert.True(TConvertClass.ToBoolean("yes"))
        Assert.Equal("1.234,50", TConvertClass.FormatPrice(1234.5))
        ' The text is parsed into the type argument, with the second argument as the fallback.
        Assert.Equal(7L, TConvertClass.FromStringType(Of Long)("7", 0L))
    End Sub

    <Fact>
    Public Sub TCryptString_BothCiphersRoundTrip()
        Dim text = "Kasse 4711: Passwort!"
        Dim aes = TCryptString.Crypt(text)
        Assert.NotEqual(text, aes)
        ' Two encryptions of the same text differ, yet both decrypt, so Crypt's output varies from
        ' call to call.
        Assert.NotEqual(aes, TCryptString.Crypt(text))
        Assert.Equal(text, TCryptString.DeCrypt(aes))

        Dim gost = New TCryptString.Gost().CryptString(text)
        Assert.NotEqual(text, gost)
        ' A separate Gost instance decrypts the text, so the cipher needs no state from the
        ' instance that encrypted it.
        Assert.Equal(text, New TCryptString.Gost().DeCryptString(gost))
    End Sub

    ''' <summary>
    ''' A public class with a parameterless constructor and a public property, which XmlSerializer
    ''' needs to rebuild the values.
    ''' </summary>
    Public Class Counter
        Public Property Count As Integer
    End Class

    <Fact>
    Public Sub TDynamicDictionary_CreatesOnReadAndRoundTripsXml()
        Dim dict As New TDynamicDictionary(Of String, Counter)
        ' Reading a missing key creates a new Counter, so += works on "b" without adding it first.
        dict("b").Count += 2
        dict("a").Count = 1
        ' With False the lookup does not create an entry. Keys then holds only a and b, in sorted
        ' order even though b was created first.
        Assert.Null(dict("c", False))
        Assert.Equal({"a", "b"}, dict.Keys)

        Dim serializer As New XmlSerializer(GetType(TDynamicDictionary(Of String, Counter)))
        Dim text As New StringWriter
        serializer.Serialize(text, dict)
        Dim back = CType(serializer.Deserialize(New StringReader(text.ToString())), TDynamicDictionary(Of String, Counter))

        Assert.Equal({"a", "b"}, back.Keys)
        Assert.Equal(2, back("b").Count)
    End Sub

    <Fact>
    Public Sub TLockFile_LocksAndReleases()
        Dim name = Path.Combine(Folder, "var", "lock", "app.lck")
        ' The lock folder does not exist yet, and TryLock creates the file within it.
        Dim lock As New TLockFile With {.InstanzName = name}
        Assert.True(CBool(lock.TryLock()))
        Assert.True(File.Exists(name))
        lock.ReleaseLock()
        ' After the release LockFile is Nothing, and a second instance can take the same lock.
        Assert.Null(lock.LockFile)
        Assert.True(CBool(New TLockFile With {.InstanzName = name}.TryLock()))
    End Sub

    <Fact>
    Public Sub TApplication_KeepsTheName()
        ' The name is shared state, so the old one is put back in Finally for other tests.
        Dim old = TApplication.GetName()
        Try
            TApplication.SetName("posexport")
            Assert.Equal("posexport", TApplication.GetName())
        Finally
            TApplication.SetName(old)
        End Try
    End Sub

    <Fact>
    Public Sub TInteger_ConvertsItsValue()
        ' Value accepts the string "42" and holds it as a number.
        Dim number As New TData.TBaseData.TInteger With {.Value = "42"}
        Assert.Equal(42L, number.AsInteger())
        Assert.Equal(42D, number.AsNumber())
        Assert.Equal("42", number.AsString())
        Assert.True(number.AsBoolean())
        Assert.False(New TData.TBaseData.TInteger(0).AsBoolean())
        ' An integer value cannot be read as a date, and the call throws.
        Assert.Throws(Of Exception)(Function() number.AsDateTime())
    End Sub

    <Fact>
    Public Sub TNetSocket_SendsAndReceivesBothFramings()
        ' Port 0 lets the system choose a free port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim socket As New TNetSocket With {.DestinationIp = "127.0.0.1", .DestinationPort = CType(listener.LocalEndpoint, IPEndPoint).Port}
            ' The connect is queued in the listener backlog, so sending works before
            ' AcceptTcpClient runs.
            Assert.True(socket.SendSocket("hallo"))
            Using station = listener.AcceptTcpClient(), stream = station.GetStream()
                Dim reader As New StreamReader(stream)
                Assert.Equal("hallo", reader.ReadLine())
                Dim send = Sub(data As String)
                               Dim bytes = System.Text.Encoding.UTF8.GetBytes(data)
                               stream.Write(bytes, 0, bytes.Length)
                           End Sub
                ' In the old framing Chr(5) starts and Chr(6) ends a message; the leading "x" is
                ' skipped.
                send("x" & Chr(5) & "alt" & Chr(6))
                Assert.Equal("alt", socket.ReceiveOldSocket())
                ' The new framing returns the message between the fortythreedataexchange tags,
                ' with the tags kept. "Käse" checks UTF-8 multibyte text.
                send("<fortythreedataexchange>Käse</fortythreedataexchange>")
                Assert.Equal("<fortythreedataexchange>Käse</fortythreedataexchange>", socket.ReceiveNewSocket())
                ' This frame has a start but no end; leaving the Using block closes the
                ' connection.
                send("x" & Chr(5) & "halb")
            End Using
            ' The station closes the connection in the middle of a frame, for each framing.
            Assert.Equal("halb", socket.ReceiveOldSocket())
            ' ResetSocket drops the old connection, so the next send opens a new one that the
            ' second accept receives.
            socket.ResetSocket()
            Assert.True(socket.SendSocket("neu"))
            Using station = listener.AcceptTcpClient(), stream = station.GetStream()
                Assert.Equal("neu", New StreamReader(stream).ReadLine())
                ' The frame stops after a multibyte character, before the closing tag.
                Dim bytes = System.Text.Encoding.UTF8.GetBytes("<fortythreedataexchange>Kä")
                stream.Write(bytes, 0, bytes.Length)
            End Using
            Assert.Equal("<fortythreedataexchange>Kä", socket.ReceiveNewSocket())
        Finally
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TMail_SendsToTheSmtpServer()
        ' aiosmtpd's Mailbox handler stores each received message as a file in the maildir folder.
        Dim port = FreePort()
        Dim sink = Process.Start(New ProcessStartInfo("/usr/bin/python3",
            "-m aiosmtpd -n -c aiosmtpd.handlers.Mailbox maildir -l 127.0.0.1:" & port) With {.UseShellExecute = False})
        Try
            ' Polls up to 100 times at 100 ms, about ten seconds, until the server accepts
            ' connections.
            For i = 1 To 100
                Try
                    Using probe As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Thread.Sleep(100)
                End Try
            Next
            Assert.False(sink.HasExited, "Debian's python3-aiosmtpd is missing")
            File.WriteAllLines("body.txt", {"Guten Tag,", "die Datei liegt bei."})
            File.WriteAllText("umsatz.csv", "Nr;Betrag")
            ' MailBody names a file whose text becomes the message body.
            File.WriteAllLines("mail.ini", {"[EMail]", "Server=127.0.0.1", "MailPort=" & port, "Sender=kasse@example.org",
                                            "MailSubject=Tagesabschluss", "MailBody=body.txt"})
            Dim mail As New TMail
            mail.InitMail("mail.ini")

            ' The subject argument is empty, so the subject comes from MailSubject in the ini.
            Assert.True(mail.SendEMail("chef@example.org", "", "umsatz.csv", Nothing))

            Dim arrived As String() = {}
            ' Waits up to 50 times 100 ms for the handler to write the message.
            For i = 1 To 50
                If Directory.Exists("maildir/new") Then arrived = Directory.GetFiles("maildir/new")
                If arrived.Length > 0 Then Exit For
                Thread.Sleep(100)
            Next
            ' Carriage returns are removed so that Base64Part can search for double line feeds.
            Dim message = File.ReadAllText(arrived.Single()).Replace(vbCr, "")
            Assert.Contains("Subject: Tagesabschluss", message)
            ' The Mailbox handler adds X-MailFrom and X-RcptTo from the SMTP envelope.
            Assert.Contains("X-MailFrom: kasse@example.org", message)
            Assert.Contains("X-RcptTo: chef@example.org", message)
            ' The body is sent as UTF-16 with a byte order mark, which TrimStart removes, and its
            ' lines end in CRLF.
            Assert.Equal("Guten Tag," & vbCrLf & "die Datei liegt bei." & vbCrLf,
                         System.Text.Encoding.Unicode.GetString(Base64Part(message, "charset=utf-16")).TrimStart(ChrW(&HFEFF)))
            ' The attachment arrives byte for byte as written.
            Assert.Equal("Nr;Betrag", System.Text.Encoding.UTF8.GetString(Base64Part(message, "filename=umsatz.csv")))
        Finally
            ' The server is stopped in Finally even when an assertion fails.
            sink.Kill()
            sink.WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub FilesAndInis_FailSoftlyAndFollowTheirRules()
        Assert.False(TFile.Copy("fehlt.txt", "ziel.txt"))
        Assert.False(File.Exists("ziel.txt"))
        ' Opening a missing file for reading does not throw. IsOpen is False and ReadLine gives an
        ' empty string.
        Dim missing As New TFile("fehlt.txt", TFile.FileOpenMode.Read, TFile.FileType.Text)
        Assert.False(missing.IsOpen())
        Assert.Equal("", missing.ReadLine())
        ' A missing folder gives Nothing, not an empty array.
        Assert.Null(TFile.GetDirectoryContent("fehlt", "*"))
        File.WriteAllText("zeilen.txt", "eins")
        ' ReadAllLines on a file opened in Binary mode returns no lines.
        Assert.Empty(New TFile("zeilen.txt", TFile.FileOpenMode.Read, TFile.FileType.Binary).ReadAllLines())

        ' Covers an empty value, a non-numeric number, "1" as a flag, and a second section that
        ' repeats A in lower case.
        File.WriteAllLines("rules.ini", {"[A]", "Leer=", "Zahl=zwölf", "Flag=1", "Wert=erste", "[B]", "[a]", "Wert=zweite"})
        Dim ini As New TMyIniFile
        ini.Load("rules.ini")
        ' An empty value falls back to the default.
        Assert.Equal("vorgabe", ini.GetEntryValue("A", "Leer", "vorgabe"))
        ' Text that is not a number gives 0, not the default of 7.
        Assert.Equal(0, ini.GetEntryValue("A", "Zahl", 7))
        ' "1" does not count as True, so the result is False despite the default of True.
        Assert.False(ini.GetEntryValue("A", "Flag", True))
        ' [a] repeats [A], and the value from the first section wins.
        Assert.Equal("erste", ini.GetEntryValue("A", "Wert", ""))
        Assert.Equal(0, ini.SectionElementCount("B"))
        Assert.Equal("fehlt", ini.GetEntryValue("C", "Wert", "fehlt"))
        ' A path that runs through an existing file cannot be written, and Save returns False.
        Assert.False(ini.Save("rules.ini/neu.ini"))
    End Sub

    <Fact>
    Public Sub Conversions_FallBackOnBadInput()
        Assert.Equal(5, TConvertClass.ToInt("abc", 5))
        ' "2,5" under de-DE is two and a half, and ToInt gives 2.
        Assert.Equal(2, TConvertClass.ToInt("2,5"))
        Assert.False(TConvertClass.ToBoolean("nein", True))
        ' "nein" gives False despite the default of True, and an empty string gives the default.
        Assert.True(TConvertClass.ToBoolean("", True))
        ' Unparsable text gives a fixed fallback date rather than throwing.
        Assert.Equal(New DateTime(2000, 1, 1), TConvertClass.StringToDateTime("Unsinn"))
        ' The word "Archive" gives today's date, the same word the export tests pass as from= and
        ' to=.
        Assert.Equal(Today, TConvertClass.StringToDate("Archive"))
        Assert.Equal(New Date(), TConvertClass.MergeDate(Nothing, Nothing))
        ' Text that is not base64 comes back unchanged.
        Assert.Equal("kein base64!", TCryptString.DeCrypt("kein base64!"))
        Dim number As New TData.TBaseData.TInteger With {.Value = 2.5}
        ' 2.5 stored in a TInteger reads back as 2. A non-numeric string throws
        ' InvalidCastException at assignment.
        Assert.Equal(2L, number.AsInteger())
        Assert.Throws(Of InvalidCastException)(Sub() number.Value = "zwei")
    End Sub

    <Fact>
    Public Sub SocketAndMail_FailuresGiveFalseOrEmpty()
        ' Nothing listens on a FreePort port, so sending fails with False. ResetSocket after that
        ' failure does not throw.
        Dim closed As New TNetSocket With {.DestinationIp = "127.0.0.1", .DestinationPort = FreePort()}
        Assert.False(closed.SendSocket("niemand"))
        closed.ResetSocket()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            ' The listener never accepts or sends anything, so the short TimeOut makes the receive
            ' return an empty string.
            Dim silent As New TNetSocket With {.DestinationIp = "127.0.0.1", .DestinationPort = CType(listener.LocalEndpoint, IPEndPoint).Port, .TimeOut = 0.3}
            Assert.Equal("", silent.ReceiveNewSocket())
        Finally
            listener.Stop()
        End Try

        ' No SMTP server runs on this port, so every send below fails.
        Dim mail As New TMail With {.MailServer = "127.0.0.1", .MailPort = FreePort(), .MailAbsenderEmail = "kasse@example.org"}
        Assert.False(mail.SendEMail("chef@example.org", "Test", "", New List(Of String) From {"x"}))
        File.WriteAllText("da.txt", "x")
        ' Attachments are a comma-separated list of files, and a missing one makes the send fail.
        Assert.False(mail.SendEMail("chef@example.org", "Test", "da.txt,fehlt.txt", Nothing))
        ' The attachment file is closed again.
        File.Open("da.txt", FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
    End Sub
End Class
