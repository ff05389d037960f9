' Keeps named integer counters in one data file handled through TDatFile. All the counters live as
' entries of the dictionary stored under key 1 of its content. Every read or write loads the file
' again from CounterPath and CounterFile. GetAndIncrementCounter combines GetCounter and
' SetCounter, so it loads the file twice and saves it once.
Imports System.Collections.Generic

Public Class TCounterFile
    Private m_CounterPath As String = "."
    Private m_CounterFile As String = "counter.txt"
    Public Property CounterPath() As String
        Get
            Return m_CounterPath
        End Get
        Set(ByVal value As String)
            m_CounterPath = value
        End Set
    End Property

    Public Property CounterFile() As String
        Get
            Return m_CounterFile
        End Get
        Set(ByVal value As String)
            m_CounterFile = value
        End Set
    End Property
    Private m_CounterName As String = "default"
    Public Property CounterName() As String
        Get
            Return m_CounterName
        End Get
        Set(ByVal value As String)
            m_CounterName = value
        End Set
    End Property
    Private Dat As TDatFile = New TDatFile

    ''' <summary>
    ''' Only stores the three settings; the file is not touched until a counter is read, set or
    ''' reset.
    ''' </summary>
    Public Sub New(ByVal Path As String, ByVal FileName As String, ByVal Name As String)
        CounterPath = Path
        CounterFile = FileName
        CounterName = Name
    End Sub

    Public Sub Reset()
        Dim FileCounterPath As String = TFile.BuildCompleteFileName(CounterPath, CounterFile)
        ' Removes the whole file, so every counter name kept in it goes, not only CounterName.
        TFile.Delete(FileCounterPath, True)
    End Sub
    Public Sub SetCounter(ByVal Value As Integer)
        Dim FileCounterPath As String = TFile.BuildCompleteFileName(CounterPath, CounterFile)
        Dat.Load(FileCounterPath)
        Dim LineContent As Dictionary(Of String, String)
        Dim Content As TDynamicDictionary(Of Integer, Dictionary(Of String, String)) = Dat.GetDatContent()
        ' Empty content gets a fresh dictionary. Otherwise entry 1 is updated in place, so other
        ' counter names stored there survive the save.
        If (Content.Count() = 0) Then
            LineContent = New Dictionary(Of String, String)
        Else
            LineContent = Content.Item(1)
        End If
        If (LineContent.ContainsKey(CounterName)) Then
            ' The Integer is stored as its text because the dictionary holds strings.
            LineContent(CounterName) = Value
        Else
            LineContent.Add(CounterName, Value)
        End If
        Content.Item(1) = LineContent
        Dat.SetDatContent(Content)
        Dat.Save(FileCounterPath)
    End Sub
    Public Function GetCounter() As Integer
        Dim FileCounterPath As String
        Dim Counter As Integer = 0
        Dim Content As TDynamicDictionary(Of Integer, Dictionary(Of String, String)) = Nothing
        Dim LineContent As Dictionary(Of String, String) = Nothing
        FileCounterPath = TFile.BuildCompleteFileName(CounterPath, CounterFile)
        Dat.Load(FileCounterPath)
        Content = Dat.GetDatContent()

        ' Returns 0 when the content is empty or the name is absent. Stored text that is not a
        ' number makes CInt throw, and that exception is not caught here.
        If (Content.Count > 0) Then
            LineContent = Content.Item(1)
            If (LineContent.ContainsKey(CounterName)) Then
                Counter = CInt(LineContent.Item(CounterName))
            End If
        End If
        Return Counter
    End Function
    Public Function GetAndIncrementCounter()
        ' For a new name GetCounter gives 0, so the first call stores and returns 1 and the next
        ' returns 2.
        Dim Counter As Integer = GetCounter() + 1
        SetCounter(Counter)
        Return Counter
    End Function

End Class
