' Converts between text and numbers, booleans and dates by fixed rules, and on bad input returns a
' caller default, a fixed value or the current time. FromStringType sends a string to ToInt,
' ToLong, ToDbl or ToBoolean according to the runtime type of the default. PropertyStringSetter
' builds on FromStringType and assigns the parsed value only when it differs. The date helpers
' write fixed dd.MM.yyyy and HH:mm:ss forms by hand, and MergeDate parses their joined output back
' with exact formats. The string parsers try those same forms first, then the culture-aware CDate,
' and log through NLog when that also fails.
Imports System.Globalization
Imports NLog

Public Class TConvertClass
    ' alles statisch
#Region "   Konvertierung"
#Region "       generic setter"
    ''' <summary>
    ''' Works through ByRef, so the caller's own field changes. The default equality comparer
    ''' decides whether to assign, so an equal value leaves the variable untouched, and reference
    ''' types are compared with their Equals.
    ''' </summary>
    Public Shared Sub PropertySetter(Of T)(ByRef Variable As T, Value As T)
        If (Not System.Collections.Generic.EqualityComparer(Of T).Default.Equals(Variable, Value)) Then
            Variable = Value
        End If
    End Sub
    ''' <summary>
    ''' No default is passed, so FromStringType works from the type of New T. Its Object result is
    ''' converted back to T on assignment, so for Integer a failed parse stores 0 rather than
    ''' keeping the old value.
    ''' </summary>
    Public Shared Sub PropertyStringSetter(Of T As New)(ByRef Variable As T, OrgValue As String)
        Dim Value As T = FromStringType(Of T)(OrgValue)

        If (Not System.Collections.Generic.EqualityComparer(Of T).Default.Equals(Variable, Value)) Then
            Variable = Value
        End If
    End Sub
#End Region
#Region "       strings"
#Region "           generic"
    ''' <summary>
    ''' Chooses the converter by the runtime type of DefaultValue, or of New T when DefaultValue is
    ''' Nothing; GetType.ToString gives full names such as "System.Int32". For any other type a
    ''' message box appears and the default (or New T) is returned.
    ''' </summary>
    Public Shared Function FromStringType(Of T As New)(Str As String, Optional DefaultValue As T = Nothing) As Object
        ' For value types an omitted default is already boxed as 0 or False, so Value is Nothing
        ' only for reference types, where New T supplies an instance whose type can be inspected.
        Dim Value As Object = DefaultValue
        If (Value Is Nothing) Then
            Value = New T()
        End If
        ' GetType.ToString yields full names, so only the System.* labels in each Case can match;
        ' the short VB names never do.
        Select Case Value.GetType.ToString()
            Case "Integer", "System.Int32"
                ' DefaultValue is passed on unchanged, so for an Integer T with no default, an
                ' unparsable "abc" yields 0.
                Value = ToInt(Str, DefaultValue)
            Case "Long", "System.Int64"
                Value = ToLong(Str, DefaultValue)
            Case "Double", "System.Double"
                Value = ToDbl(Str, DefaultValue)
            Case "Boolean", "System.Boolean"
                Value = ToBoolean(Str, DefaultValue)
            Case "String", "System.String"
                Value = Str
            Case Else
                MsgBox("ToType")
        End Select
        Return Value
    End Function
#End Region
    ''' <summary>
    ''' Empty or Nothing text returns DefaultValue. Any conversion error, including an overflow such
    ''' as "3000000000", is swallowed and also leaves DefaultValue.
    ''' </summary>
    Public Shared Function ToInt(ByRef str As String, Optional ByVal DefaultValue As Object = 0) As Integer
        ToInt = DefaultValue
        Try
            If Not String.IsNullOrEmpty(str) Then ToInt = CInt(str)
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Same contract as ToInt with a 64-bit range, so "3000000000" succeeds here.
    ''' </summary>
    Public Shared Function ToLong(ByRef str As String, Optional ByVal DefaultValue As Object = 0) As Long
        ToLong = DefaultValue
        Try
            If Not String.IsNullOrEmpty(str) Then ToLong = CLng(str)
        Catch ex As Exception
        End Try
    End Function
    Public Shared Function ToDbl(ByRef str As String, Optional ByVal DefaultValue As Object = 0) As Double
        ToDbl = DefaultValue
        Try
            If Not String.IsNullOrEmpty(str) Then
                ' When both separators occur, dots are taken as thousands separators: "1.234,56"
                ' becomes "1234,56" and then "1234.56", giving 1234.56. Because str is ByRef, the
                ' caller's variable also loses its dots.
                If str.Contains(".") And str.Contains(",") Then str = str.Replace(".", "")
                ' Val reads a dot as the decimal point whatever the culture and stops at the first
                ' character it cannot use. So "1,5" gives 1.5 and "12abc" gives 12 without an
                ' exception.
                ToDbl = Val(str.Replace(",", "."))
            End If
        Catch ex As Exception
        End Try
    End Function
    Public Shared Function ToBoolean(ByRef str As String, Optional ByVal DefaultValue As Object = False) As Boolean
        ToBoolean = DefaultValue
        Try
            If Not String.IsNullOrEmpty(str) Then
                ' Any non-empty text other than TRUE, YES or 1 (compared case-insensitively) is
                ' False, so "no" and "ja" both give False. Only empty or Nothing keeps
                ' DefaultValue.
                Select Case str.ToUpper()
                    Case "TRUE", "YES", "1"
                        ToBoolean = True
                    Case Else
                        ToBoolean = False
                End Select

            End If
        Catch ex As Exception
        End Try
    End Function
#Region "       Date/Time"
    ''' <summary>
    ''' Joins the date of Datum and the clock time of Uhrzeit as "dd.MM.yyyy HH:mm:ss" text and
    ''' parses it again in that fixed form, whatever the current culture. A part equal to the
    ''' default Date contributes an empty string; with both default the result is the default Date.
    ''' </summary>
    Public Shared Function MergeDate(Datum As Date, Uhrzeit As Date) As Date
        Dim DatenTeil As String = ""
        Dim Zeitteil As String = ""
        MergeDate = New Date()
        ' Comparing a Date with Nothing tests against the default Date value, which marks that
        ' part as absent.
        If Datum <> Nothing Then DatenTeil = DateToStr(Datum)
        If Uhrzeit <> Nothing Then Zeitteil = TimeToString(Uhrzeit)
        If DatenTeil & Zeitteil <> "" Then
            ' Date-only input ends with a trailing space and time-only input starts with a leading
            ' one. AllowWhiteSpaces lets them match "dd.MM.yyyy" and "HH:mm:ss", and
            ' NoCurrentDateDefault puts a time-only result on the default Date's day rather than
            ' today.
            MergeDate = Date.ParseExact(DatenTeil & " " & Zeitteil, {"dd.MM.yyyy HH:mm:ss", "dd.MM.yyyy", "HH:mm:ss"}, CultureInfo.InvariantCulture,
                                        DateTimeStyles.AllowWhiteSpaces Or DateTimeStyles.NoCurrentDateDefault)
        End If
    End Function

    Public Shared Function DateTimeToStr(ByRef Datum As DateTime) As String
        Dim str As String = ""
        Try

            Dim tag, monat, jahr, stunde, minute, sekunde As Integer

            tag = Datum.Day
            monat = Datum.Month
            jahr = Datum.Year

            stunde = Datum.Hour
            minute = Datum.Minute
            sekunde = Datum.Second

            ' Each field is zero-padded to a fixed width, whatever the culture. Hour 9, minute 5
            ' and second 3 become "09:05:03", and year 987 becomes "0987".
            str = tag.ToString("00") & "." & monat.ToString("00") & "." & jahr.ToString("0000") & " " & stunde.ToString("00") & ":" & minute.ToString("00") & ":" & sekunde.ToString("00")
        Catch ex As Exception
            LogManager.GetCurrentClassLogger().ErrorException("Fehler beim Konvertieren von DateTime nach String: " & Datum & "/" & ex.Message, ex)
        End Try
        Return str
    End Function
    Public Shared Function DateToStr(ByRef Datum As DateTime) As String
        Dim str As String = ""
        Try

            Dim tag, monat, jahr As Integer

            tag = Datum.Day
            monat = Datum.Month
            jahr = Datum.Year

            ' Same fixed padding as DateTimeToStr without the time; this is the date half that
            ' MergeDate parses back.
            str = tag.ToString("00") & "." & monat.ToString("00") & "." & jahr.ToString("0000")
        Catch ex As Exception
            LogManager.GetCurrentClassLogger().ErrorException("Fehler beim Konvertieren von Datum nach String: " & Datum & "/" & ex.Message, ex)
        End Try
        Return str
    End Function
    Public Shared Function TimeToString(ByRef Datum As DateTime) As String
        Dim str As String = ""
        Try
            Dim stunde, minute, sekunde As Integer

            stunde = Datum.Hour
            minute = Datum.Minute
            sekunde = Datum.Second

            ' Datum.Hour is on the 24-hour clock, so an afternoon hour is written as 14, not 2,
            ' matching the HH in MergeDate's formats.
            str = stunde.ToString("00") & ":" & minute.ToString("00") & ":" & sekunde.ToString("00")
        Catch ex As Exception
            LogManager.GetCurrentClassLogger().ErrorException("Fehler beim Konvertieren von Uhrzeit nach String: " & Datum & "/" & ex.Message, ex)
        End Try
        Return str
    End Function

    Public Shared Function StringToTime(ByRef str As String) As Date
        ' Now is the result whenever neither the three-part path nor CDate succeeds.
        Dim d As Date = Now
        Try
            Dim stundeminutesekunde() As String = str.Split(":")
            Dim _stunde, _minute, _sekunde As Integer
            If stundeminutesekunde.Length = 3 Then

                _stunde = CInt(stundeminutesekunde(0))
                _minute = CInt(stundeminutesekunde(1))
                _sekunde = CInt(stundeminutesekunde(2))
                ' Each part is range-checked. "25:00:00" fails the check and falls through to
                ' CDate, which throws and leaves Now.
                If _stunde >= 0 And _stunde <= 23 _
                    And _minute >= 0 And _minute <= 59 _
                    And _sekunde >= 0 And _sekunde <= 59 Then
                    ' The date part is a fixed base day in 1900, so only the clock time carries
                    ' meaning.
                    d = New Date(1900, 1, 1, _stunde, _minute, _sekunde)
                    Return d
                End If
            End If
            ' Other shapes, such as "12:30", are left to CDate, which reads them with the current
            ' culture.
            d = CDate(str)
        Catch ex As Exception
            Try
                ' The conversion is run again inside its own handler, and only that second
                ' exception is logged. Its result is discarded, so d keeps its earlier value.
                Dim ret As Date = CDate(str)
            Catch ex2 As Exception
                LogManager.GetCurrentClassLogger().ErrorException("Fehler beim Konvertieren von String nach Zeit: " & str & "/" & ex2.Message, ex2)
            End Try
        End Try
        Return d
    End Function
    Public Shared Function StringToDateTime(ByRef str As String) As DateTime
        Dim MyCultureInfo As System.Globalization.CultureInfo
        ' The en-US culture fixes month-before-day order for ambiguous input, independent of the
        ' machine's culture.
        MyCultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        Try
            Return DateTime.Parse(str, MyCultureInfo)
        Catch ex As Exception
            ' Any parse failure, including Nothing input, returns the fixed year-2000 midnight
            ' value instead of throwing.
            Return New DateTime(2000, 1, 1, 0, 0, 0)
        End Try

    End Function
    Public Shared Function StringToDate(ByRef str As String) As Date
        Dim d As Date = Now
        Try
            Dim tagmonatjahr() As String = str.Split(".")
            Dim _tag, _monat, _jahr As Integer
            If tagmonatjahr.Length = 3 Then

                _tag = CInt(tagmonatjahr(0))
                _monat = CInt(tagmonatjahr(1))
                _jahr = CInt(tagmonatjahr(2))
                ' The day is only checked against 1 to 31, so day 31 in a 30-day month passes. New
                ' Date then throws, the catch path logs, and the result stays Now.
                If _tag >= 1 And _tag <= 31 _
                    And _monat >= 1 And _monat <= 12 _
                    And _jahr >= 1900 And _jahr <= 2200 Then
                    d = New Date(_jahr, _monat, _tag)
                    Return d
                End If
            End If
            ' "archive" in any letter case, or an empty string, maps to today's date at midnight.
            ' Exit Try skips the CDate below.
            If str.ToLower() = "archive" Or str.Length = 0 Then
                d = Now.Date
                Exit Try
            End If
            d = CDate(str)
        Catch ex As Exception
            Try
                Dim ret As Date = CDate(str)
            Catch ex2 As Exception
                LogManager.GetCurrentClassLogger().ErrorException("Fehler beim Konvertieren von String nach Datun: " & str & "/" & ex2.Message, ex2)
            End Try
        End Try
        Return d
    End Function


#End Region
#End Region
#Region "       numbers"
#Region "           generic"
#End Region
    ''' <summary>
    ''' Formatiert eine Zahl mit 2 Nachkommastellen
    ''' </summary>
    ''' <param name="zahl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function FormatPrice(ByRef zahl As Double) As String
        ' FormatNumber rounds to two places and uses the current culture's decimal and group
        ' separators, so the text differs between cultures.
        FormatPrice = FormatNumber(zahl, 2)
    End Function
#End Region
#End Region
End Class
