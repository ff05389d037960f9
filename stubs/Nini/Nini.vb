' Stand-in for the Nini INI library, which no package registry here serves. It holds only the
' members this project calls, written from those callers: [section] lines, key = value lines and
' ';' comments are parsed for real, and Save writes the sections and keys back.
Imports System.IO

Namespace Nini.Ini

    Public Class IniReader
        Public ConsumeAllKeyText As Boolean = False
        Friend ReadOnly FileName As String

        ''' <summary>
        ''' Only the file name is stored here, and the file is read when an IniDocument is built
        ''' from this reader, so a missing file fails there; the real Nini IniReader opens the file
        ''' in this constructor.
        ''' </summary>
        Public Sub New(ByVal fileName As String)
            Me.FileName = fileName
        End Sub
    End Class

    Public Class IniDocument
        Friend ReadOnly Sections As New List(Of KeyValuePair(Of String, List(Of KeyValuePair(Of String, String))))

        Public Sub New(ByVal reader As IniReader)
            Dim current As List(Of KeyValuePair(Of String, String)) = Nothing
            For Each raw As String In File.ReadAllLines(reader.FileName)
                Dim line As String = raw.Trim
                If line.StartsWith("[") AndAlso line.Contains("]") Then
                    current = New List(Of KeyValuePair(Of String, String))
                    Sections.Add(New KeyValuePair(Of String, List(Of KeyValuePair(Of String, String)))(line.Substring(1, line.IndexOf("]") - 1).Trim, current))
                    Continue For
                End If
                If line = "" OrElse line.StartsWith(";") OrElse current Is Nothing Then Continue For
                Dim eq As Integer = line.IndexOf("=")
                If eq < 0 Then Continue For
                Dim value As String = line.Substring(eq + 1)
                ' A ';' starts a comment unless the whole text after "=" is wanted.
                If Not reader.ConsumeAllKeyText AndAlso value.Contains(";") Then value = value.Substring(0, value.IndexOf(";"))
                current.Add(New KeyValuePair(Of String, String)(line.Substring(0, eq).Trim, value.Trim))
            Next
        End Sub
    End Class

End Namespace

Namespace Nini.Config

    Public Interface IConfig
        ReadOnly Property Name As String
        Function [Get](ByVal key As String) As String
        Function [Get](ByVal key As String, ByVal defaultValue As String) As String
        Function GetInt(ByVal key As String, ByVal defaultValue As Integer) As Integer
        Function GetFloat(ByVal key As String, ByVal defaultValue As Single) As Single
        Function GetBoolean(ByVal key As String, ByVal defaultValue As Boolean) As Boolean
        Sub [Set](ByVal key As String, ByVal value As Object)
        Function GetKeys() As String()
    End Interface

    Public Class IniConfig
        Implements IConfig

        Private ReadOnly m_Source As IniConfigSource
        Private ReadOnly m_Name As String
        Private ReadOnly m_Keys As New List(Of String)
        Private ReadOnly m_Values As New List(Of String)

        Friend Sub New(ByVal source As IniConfigSource, ByVal name As String)
            m_Source = source
            m_Name = name
        End Sub

        Public ReadOnly Property Name As String Implements IConfig.Name
            Get
                Return m_Name
            End Get
        End Property

        Private Function IndexOf(ByVal key As String) As Integer
            Dim mode As StringComparison = If(m_Source.CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Return m_Keys.FindIndex(Function(k) String.Equals(k, key, mode))
        End Function

        Public Function [Get](ByVal key As String) As String Implements IConfig.Get
            Return [Get](key, Nothing)
        End Function

        Public Function [Get](ByVal key As String, ByVal defaultValue As String) As String Implements IConfig.Get
            Dim i As Integer = IndexOf(key)
            Return If(i < 0, defaultValue, m_Values(i))
        End Function

        Public Function GetInt(ByVal key As String, ByVal defaultValue As Integer) As Integer Implements IConfig.GetInt
            Dim value As String = [Get](key)
            Return If(value Is Nothing, defaultValue, Integer.Parse(value, Globalization.CultureInfo.InvariantCulture))
        End Function

        Public Function GetFloat(ByVal key As String, ByVal defaultValue As Single) As Single Implements IConfig.GetFloat
            Dim value As String = [Get](key)
            Return If(value Is Nothing, defaultValue, Single.Parse(value, Globalization.CultureInfo.InvariantCulture))
        End Function

        Public Function GetBoolean(ByVal key As String, ByVal defaultValue As Boolean) As Boolean Implements IConfig.GetBoolean
            Dim value As String = [Get](key)
            If value Is Nothing Then Return defaultValue
            Select Case value.ToLower
                Case "true", "yes", "on", "1"
                    Return True
                Case "false", "no", "off", "0"
                    Return False
            End Select
            Throw New ArgumentException("Value '" & value & "' of key " & key & " is not a boolean")
        End Function

        Public Sub [Set](ByVal key As String, ByVal value As Object) Implements IConfig.Set
            Dim i As Integer = IndexOf(key)
            If i < 0 Then
                m_Keys.Add(key)
                m_Values.Add(CStr(value))
            Else
                m_Values(i) = CStr(value)
            End If
        End Sub

        Public Function GetKeys() As String() Implements IConfig.GetKeys
            Return m_Keys.ToArray
        End Function
    End Class

    Public Class ConfigCollection
        Private ReadOnly m_List As New List(Of IConfig)

        Default Public ReadOnly Property Item(ByVal index As Integer) As IConfig
            Get
                Return m_List(index)
            End Get
        End Property

        ''' <summary>The section of that name, or Nothing.</summary>
        Default Public ReadOnly Property Item(ByVal name As String) As IConfig
            Get
                Return m_List.Find(Function(c) c.Name = name)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return m_List.Count
            End Get
        End Property

        Friend Sub Add(ByVal config As IConfig)
            m_List.Add(config)
        End Sub
    End Class

    Public Class IniConfigSource
        Public CaseSensitive As Boolean = True
        Private m_Configs As New ConfigCollection

        Public Sub New()
        End Sub

        Public Sub New(ByVal document As Nini.Ini.IniDocument)
            Fill(document)
        End Sub

        Public Sub Load(ByVal fileName As String)
            m_Configs = New ConfigCollection
            Fill(New Nini.Ini.IniDocument(New Nini.Ini.IniReader(fileName)))
        End Sub

        Private Sub Fill(ByVal document As Nini.Ini.IniDocument)
            For Each section In document.Sections
                Dim config As IConfig = If(m_Configs(section.Key), AddConfig(section.Key))
                For Each entry In section.Value
                    config.Set(entry.Key, entry.Value)
                Next
            Next
        End Sub

        Public ReadOnly Property Configs As ConfigCollection
            Get
                Return m_Configs
            End Get
        End Property

        Public Function AddConfig(ByVal name As String) As IConfig
            Dim config As New IniConfig(Me, name)
            m_Configs.Add(config)
            Return config
        End Function

        Public Sub Save(ByVal writer As TextWriter)
            For i As Integer = 0 To m_Configs.Count - 1
                Dim config As IConfig = m_Configs(i)
                writer.WriteLine("[" & config.Name & "]")
                For Each key As String In config.GetKeys
                    writer.WriteLine(key & " = " & config.Get(key))
                Next
                writer.WriteLine()
            Next
            writer.Flush()
        End Sub
    End Class

End Namespace
