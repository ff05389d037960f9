''' <summary>
''' Holds one process-wide application name that SetName replaces and GetName returns.
''' </summary>
Public Module TApplication
    Private m_appname As String = "tapplication"
    Public Sub SetName(AppName As String)
        m_appname = AppName
    End Sub
    Public Function GetName() As String
        Return m_appname
    End Function

End Module
