Imports System.IO
Imports Nini.Ini
Imports Nini.Config

''' <summary>
''' Wraps a Nini IniConfigSource. Relative names resolve under "etc" below the working directory.
''' Until Load succeeds, GetString, GetDouble, GetBoolean and GetLong return their defaults.
''' </summary>
Public Class TIniFile
    Dim M_ini As IniConfigSource

    ''' <summary>Lädt die Ini Datei
    ''' </summary>
    ''' <param name="IniName">Pfad und Name der Ini Datei</param>
    ''' <param name="PfadAbsolut">Wenn True, dann ist der Pfad absolut, andernfalls im Unterverzeichnis etc</param>
    ''' <returns>Wurde die Datei geladen ergibt die Funktion TRUE sonst FALSE. Bei Fehler ist eine Fehlermeldung in einem Logfile gereportet</returns>
    ''' <remarks></remarks>

    Public Function Load(ByVal IniName As String, Optional ByVal PfadAbsolut As Boolean = False) As Boolean
        Dim ret As Boolean = False

        Try
            ' Only a name without an extension gets ".ini", so "App.INI" and a language file
            ' such as "Auftrag.lng" are kept as they are.
            If Path.GetExtension(IniName) = "" Then
                IniName = IniName & ".ini"
            End If
            Dim FullPfadName As String
            If PfadAbsolut = False Then
                FullPfadName = TFile.BuildCompleteFileName("etc", IniName)
            Else
                FullPfadName = IniName
            End If

            If TFile.Exists(FullPfadName) = True Then
                Dim Reader As IniReader = New IniReader(FullPfadName)
                ' ConsumeAllKeyText is set only for absolute paths, so the same file can be parsed
                ' differently depending on how it is named.
                If PfadAbsolut = True Then
                    Reader.ConsumeAllKeyText = True
                End If
                Dim ini As New IniDocument(Reader)
                M_ini = New IniConfigSource(ini)
                ' Entry names are then matched without regard to case; sections already are,
                ' through SearchSection.
                M_ini.CaseSensitive = False
                ret = True
            Else

                NLog.LogManager.GetCurrentClassLogger.Error("TIni Load" & IniName & " PfadAbsolut" & PfadAbsolut.ToString & " file doesn't exist")
            End If

        Catch ex As Exception

            NLog.LogManager.GetCurrentClassLogger.ErrorException("TIni Load" & IniName & " PfadAbsolut" & PfadAbsolut.ToString, ex)
        End Try

        Return ret
    End Function

    ''' <summary>Save the Inifile
    ''' </summary>
    ''' <param name="IniName">Pfad und Name der Ini Datei</param>
    ''' <param name="PfadAbsolut">Wenn True, dann ist der Pfad absolut, andernfalls im Unterverzeichnis etc</param>
    ''' <returns></returns>
    Public Function Save(ByVal IniName As String, Optional ByVal PfadAbsolut As Boolean = False) As Boolean
        Dim ret As Boolean = False
        ret = False

        Try
            ' As in Load, a name without an extension gets ".ini", so Save("app") writes the file
            ' that Load("app") read.
            If Path.GetExtension(IniName) = "" Then
                IniName = IniName & ".ini"
            End If
            Dim FullPfadName As String
            If PfadAbsolut = False Then
                FullPfadName = TFile.BuildCompleteFileName("etc", IniName)
            Else
                FullPfadName = IniName
            End If
            ' The file is overwritten as UTF-16 big endian, whatever encoding it was loaded from.
            Using sw As New StreamWriter(FullPfadName, False, System.Text.Encoding.BigEndianUnicode)
                M_ini.Save(sw)
            End Using
            ret = True
        Catch ex As Exception

            NLog.LogManager.GetCurrentClassLogger.ErrorException("TIni Save " & IniName & " Pfadabsolut:" & PfadAbsolut.ToString, ex)
        End Try

        Return ret
    End Function

    Public Function GetDouble(ByVal section As String, ByVal entry As String, Optional ByVal DefaulValue As Double = 0) As Double
        Dim ret As Double = DefaulValue
        Dim Tmp As String = DefaulValue

        Tmp = GetString(section, entry, Tmp)
        ' TryParse uses the current culture; text that does not parse gives DefaulValue back.
        If Double.TryParse(Tmp, ret) = False Then
            ret = DefaulValue
        End If

        Return ret
    End Function

    Public Function GetBoolean(ByVal section As String, ByVal entry As String, Optional ByVal DefaulValue As Boolean = False) As Boolean
        Dim ret As Boolean = DefaulValue
        Dim Tmp As String = DefaulValue
        Tmp = GetString(section, entry, Tmp)
        ' Only "True" or "False", in any case, parse; other text such as "1" returns DefaulValue.
        If Boolean.TryParse(Tmp, ret) = False Then
            ret = DefaulValue
        End If

        Return ret
    End Function

    Public Function GetString(ByVal section As String, ByVal entry As String, Optional ByVal DefaulString As String = "") As String
        Dim ret As String = DefaulString
        Dim section_index As Integer
        Try
            section_index = SearchSection(section)
            If section_index >= 0 Then
                Dim value As String = M_ini.Configs(section_index).Get(entry)
                ' VB compares Nothing as an empty string, so an empty value also falls back to
                ' DefaulString.
                If value <> Nothing Then
                    ret = value
                End If
            End If
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.InfoException("GetString" & " Section:" & section & " Entry: " & entry & " was not found", ex)

        End Try
        Return ret

    End Function

    Public Function SetString(ByVal section As String, ByVal entry As String, ByVal Value As String) As Boolean
        Dim ret As Boolean = False
        Dim section_index As Integer
        Try
            Dim cfg As IConfig
            section_index = SearchSection(section)
            If section_index >= 0 Then
                cfg = M_ini.Configs(section_index)
            Else
                ' A missing section is created; the change stays in memory until Save.
                cfg = M_ini.AddConfig(section)
            End If
            cfg.Set(entry, Value)
            ret = True

        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("TIni SetString Section: " & section & " Entry: " & entry & " Value: " & Value, ex)
        End Try

        Return ret
    End Function

    Public Function GetLong(ByVal section As String, ByVal entry As String, Optional ByVal DefaultValue As Long = 0) As Long
        Dim ret As Long
        Dim tmp As String

        tmp = GetString(section, entry, DefaultValue)
        ' Unlike GetDouble, a value that does not parse gives DefaultValue back.
        If Long.TryParse(tmp, ret) = False Then
            ret = DefaultValue
        End If

        Return ret
    End Function

    ''' <summary>Sucht den Sectionsnamen in dem file und gibt den Index der Section zurück, -1 wenn sie nicht gefunden wurde
    ''' </summary>
    Private Function SearchSection(ByVal Section As String) As Integer
        Dim ret As Integer = -1
        Dim i As Integer = 0
        Dim one As String
        Dim StringArray() As String
        StringArray = Me.GetSections

        For Each one In StringArray
            ' The match ignores case and the first one wins. The index fits M_ini.Configs because
            ' GetSections lists the sections in that order.
            If one.ToLower = Section.ToLower Then
                ret = i
                Exit For
            Else
                i = i + 1
            End If
        Next

        Return ret
    End Function

    ''' <summary>Give back all Section-names
    ''' </summary>
    Public Function GetSections() As String()
        Dim count As Integer = 0
        Dim i As Integer
        Dim ret As String()

        ' No sections give an empty array; with no loaded file the array has one element holding
        ' Nothing.
        If M_ini Is Nothing = False Then
            count = M_ini.Configs.Count
            ReDim ret(count - 1)
            For i = 0 To count - 1
                ret(i) = M_ini.Configs(i).Name
            Next
        Else
            ReDim ret(0)
        End If

        Return ret
    End Function

    Public Function GetEntryNameList(ByVal section As String) As String()
        Dim Liste(-1) As String
        Dim cfg As IConfig
        Try
            cfg = M_ini.Configs(section)
            ' On any failure, including a missing section, an empty array is returned.
            Liste = cfg.GetKeys
        Catch ex As Exception
            NLog.LogManager.GetCurrentClassLogger.ErrorException("TIni GetEntryNameList Section: " & section, ex)
        End Try

        Return Liste
    End Function

    Public Function GetSectionLines(ByVal section As String) As Dictionary(Of String, String)
        Dim entrystring As String
        Dim entry As String
        Dim Liste As String()
        Dim Tablecount As Integer
        Dim Ret As New Dictionary(Of String, String)

        Liste = GetEntryNameList(section)
        Tablecount = 0
        For Each entry In Liste
            entrystring = M_ini.Configs(section).Get(entry)
            ' If a key shows up twice, the later value wins instead of Add throwing.
            If Ret.ContainsKey(entry) Then
                Ret.Item(entry) = entrystring
            Else
                Ret.Add(entry, entrystring)
            End If
            Tablecount = Tablecount + 1
        Next

        Return Ret
    End Function

    Public Function GetEntryList(ByVal section As String) As String()
        Dim Liste(0) As String
        Dim entry As String
        Dim Tablecount As Integer

        Liste = GetEntryNameList(section)

        ReDim Preserve Liste(Liste.Length - 1)

        Tablecount = 0
        For Each entry In Liste
            ' The name array is reused, each name being replaced by "name=value".
            Liste(Tablecount) = entry & "=" & GetString(section, entry, "")
            Tablecount = Tablecount + 1
        Next

        Return Liste
    End Function

End Class
