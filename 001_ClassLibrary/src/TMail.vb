' Sends e-mail through SMTP using settings held in the public fields. InitMail fills those fields
' from the EMail section of an ini file read by TMyIniFile, and each key falls back to the field's
' current value; it can also load a default body from a text file. SendEMail builds a MailMessage
' from its arguments and uses the stored subject and body when those arguments are empty. It then
' attaches files and sends the message with an SmtpClient configured from the server, port, SSL
' flag and login fields. InitMail, or setting the fields directly, must therefore come before
' SendEMail.
Imports System.Net
Imports System.Net.Mail
Imports System.Collections.Generic

Public Class TMail
    '
    ' Variablen zum versenden der mail
    '
    Public MailAbsenderEmail As String = ""
    Public MailServer As String = ""
    Public MailLoginName As String = ""
    Public MailLoginPassword As String = ""
    Public MailSubject As String = ""
    Public MailContent As New List(Of String)
    Public MailPort As Integer = 0
    ''' <summary>
    ''' Set only from the ini key crypted in InitMail, where it decides whether the stored password
    ''' is decoded.
    ''' </summary>
    Private MailCrypted As Boolean = False
    Public MailSsl As Boolean = False
    Public Sub InitMail(ByVal IniFileName As String)
        Dim MyFile As TFile
        Dim MailBodyFile As String = ""
        Dim MyIni As New TMyIniFile

        MyIni.Load(IniFileName)
        MailServer = MyIni.GetEntryValue("EMail", "Server", MailServer)
        MailLoginName = MyIni.GetEntryValue("EMail", "LoginName", MailLoginName)
        MailAbsenderEmail = MyIni.GetEntryValue("EMail", "Sender", MailAbsenderEmail)

        MailLoginPassword = MyIni.GetEntryValue("EMail", "LoginPassword", MailLoginPassword)
        ' The Boolean overload parses with Boolean.TryParse, so only text such as true or false is
        ' understood. Other text that is present gives False, and a missing key keeps the current
        ' value.
        MailCrypted = MyIni.GetEntryValue("EMail", "crypted", MailCrypted)
        If MailCrypted Then
            MailLoginPassword = TCryptString.DeCrypt(MailLoginPassword)
        End If

        MailSubject = MyIni.GetEntryValue("EMail", "MailSubject", MailSubject)
        MailBodyFile = MyIni.GetEntryValue("EMail", "MailBody", MailBodyFile)
        ' A missing key keeps the current port. Text that is present but not an integer makes
        ' TryParse yield 0, which SendEMail treats as the default port.
        MailPort = MyIni.GetEntryValue("EMail", "MailPort", MailPort)
        MailSsl = MyIni.GetEntryValue("EMail", "MailSsl", MailSsl)
        ' With no MailBody key the file is not read, and MailContent keeps its previous lines.
        If MailBodyFile.Length > 0 Then
            MyFile = New TFile(MailBodyFile, TFile.FileOpenMode.Read, TFile.FileType.Text, Nothing)
            MailContent = MyFile.ReadAllLines
            MyFile.Close()
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when Send returned without an exception. Every failure is logged and gives
    ''' False, including a Nothing Betreff or Anlage whose Length is read.
    ''' </summary>
    Public Function SendEMail(ByVal Empfaenger As String, ByVal Betreff As String, ByVal Anlage As String, ByVal MailText As List(Of String), Optional ByVal AnlageType As String = "text/plain") As Boolean
        Dim ReturnValue As Boolean = False
        Dim Attchment As System.Net.Mail.Attachment
        Dim EMailClient As SmtpClient = Nothing
        Dim ZeileMailText As String
        Dim iLines As Integer
        Dim Mail As MailMessage = Nothing
        Dim AnlagenListe() As String
        Dim eAnlage As String

        Try
            iLines = 0
            If MailText IsNot Nothing Then iLines = MailText.Count

            NLog.LogManager.GetCurrentClassLogger().Info("Sending Email to:" & Empfaenger & " from: " & MailAbsenderEmail & " with subject:" & Betreff & " and Attachement:" & Anlage & " Mailbody has " & iLines & " Lines")

            If Betreff.Length = 0 Then
                Betreff = MailSubject
            End If
            ' A missing or empty MailText falls back to MailContent.
            If MailText Is Nothing Then
                MailText = MailContent
            ElseIf MailText.Count = 0 Then
                MailText = MailContent
            End If

            '
            'Mailobject anlegen, und einstellen
            ' 
            NLog.LogManager.GetCurrentClassLogger().Info("Creating MailMessage")

            Mail = New System.Net.Mail.MailMessage(MailAbsenderEmail, Empfaenger)
            Mail.Subject = Betreff
            Mail.BodyEncoding = System.Text.Encoding.Unicode
            ' Each line is followed by vbNewLine. Body starts as Nothing, which the & operator
            ' treats as empty, so lines a and b give a, newline, b, newline.
            For Each ZeileMailText In MailText
                Mail.Body &= ZeileMailText & vbNewLine
            Next
            'Wenn eine Anlage mitgegeben wurde, diese anhaengen
            If Anlage.Length > 0 Then
                Anlage = Anlage.Replace("/", "\\")
                ' A comma-separated list gives one attachment per piece, all with the same
                ' AnlageType content type.
                If Anlage.Contains(",") Then
                    AnlagenListe = Anlage.Split(","c)
                    For Each eAnlage In AnlagenListe
                        NLog.LogManager.GetCurrentClassLogger().Info("Creating New Attachement" & Anlage)
                        Attchment = New Attachment(eAnlage, AnlageType)
                        Mail.Attachments.Add(Attchment)
                    Next
                Else
                    NLog.LogManager.GetCurrentClassLogger().Info("Creating New Single Attachement" & Anlage)
                    Attchment = New Attachment(Anlage, AnlageType)
                    Mail.Attachments.Add(Attchment)
                End If
            End If


            '
            'Client anlegen und einstellen
            '
            If MailPort <> 0 Then
                NLog.LogManager.GetCurrentClassLogger().Info("Creating Smtp-Client with Port:" & MailPort & " on Server" & MailServer)
                EMailClient = New SmtpClient(MailServer, MailPort)
            Else
                NLog.LogManager.GetCurrentClassLogger().Info("Creating Smtp-Client with Default Port on Server" & MailServer)
                EMailClient = New SmtpClient(MailServer)
            End If


            'ssl benutzen? dann muessen wir den defaultcredentials ausmachen, direkt im Konstructor will er nicht...
            If MailSsl Then
                NLog.LogManager.GetCurrentClassLogger().Info("SSL-Encyption Enabled")
                EMailClient.EnableSsl = True
                EMailClient.UseDefaultCredentials = False

            End If

            '
            ' NetCredential brauchen wir, um uns bei gewissen Servern anzumelden
            '
            NLog.LogManager.GetCurrentClassLogger().Info("Creating Network Credentials for" & MailLoginName)
            ' Credentials are set on every send, even when MailLoginName and MailLoginPassword are
            ' still empty.
            EMailClient.Credentials = New NetworkCredential(MailLoginName, MailLoginPassword)

            '
            '
            'Eine EMail senden
            '
            NLog.LogManager.GetCurrentClassLogger().Info("Sending Message ...")
            EMailClient.Send(Mail)

            ReturnValue = True
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger().ErrorException("Error Sending mail:" & ex.Message, ex)
        Finally
            ' The attachments are disposed themselves, which closes their files (Mono's message
            ' leaves them open); the client closes its connection.
            If Mail IsNot Nothing Then
                Mail.Attachments.Dispose()
                Mail.Dispose()
            End If
            If EMailClient IsNot Nothing Then EMailClient.Dispose()
        End Try
        Return ReturnValue
    End Function

End Class
