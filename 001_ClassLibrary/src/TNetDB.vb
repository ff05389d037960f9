' Wraps one SqlConnection for reading whole tables and single rows by an [id] column. Open builds
' the connection string, closes any earlier connection and records success in m_IsOpen, which
' Close checks before closing. Every query method runs on that shared connection, so Open must
' have succeeded first. LockRecord and UnLockRecord bracket a server transaction on the same
' connection. GetNextEntry lets a caller walk a table in ascending id order, one row per call.
Imports System.Data.SqlClient

Public Class TNetDB

    Private m_IsOpen As Boolean = False

    '
    'ADO Objecte, die man braucht, wenn man via DB-Server zugreifen will
    '
    Private m_Connection As SqlConnection = Nothing

    '
    'ist die Datenbank zum Lesen geöffnet
    '
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_IsOpen
        End Get
    End Property
    '
    'Datenbank zum lesen öffnen
    '
    Public Function Open(ByVal ServerName As String, ByVal DataBaseName As String, ByVal LoginUsePassword As Boolean, ByVal User As String, ByVal Password As String) As Boolean
        Dim CB As New SqlConnectionStringBuilder
        CB.DataSource = ServerName
        If Not String.IsNullOrEmpty(DataBaseName) Then
            CB.InitialCatalog = DataBaseName
        End If
        ' With LoginUsePassword False the connection uses integrated security. User and password
        ' are written to the builder in both cases.
        CB.IntegratedSecurity = Not LoginUsePassword
        CB.UserID = User
        CB.Password = Password
        Dim ConnString As String = CB.ConnectionString
        'closes an old open connection
        Close()
        m_Connection = New SqlConnection(ConnString)
        Try
            m_Connection.Open()
            m_IsOpen = True

        Catch ex As Exception

            Dim Msg As String
            Msg = "Error Opening Database " & DataBaseName & " at server " & ServerName
            If LoginUsePassword Then
                Msg &= " with user " & User
            End If
            Msg &= " failed with Error" & ex.ToString
            NLog.LogManager.GetCurrentClassLogger().ErrorException(Msg, ex)
        End Try

        ' After a failed Open the earlier connection has already been closed, so the result is
        ' False rather than the previous state.
        Return Me.IsOpen

    End Function
    '
    'Tabelle komplett zurückliefern
    '
    Public Function GetTable(ByVal TableName As String) As DataTable
        Dim Command As String
        Dim Adapter As SqlDataAdapter
        Dim ReturnValue As New DataTable
        ' The name is bracket-quoted with any ] doubled, so a]b becomes [a]]b].
        Command = "select * from [" & Replace(TableName, "]", "]]") & "]"
        Adapter = New SqlDataAdapter(Command, m_Connection)
        Adapter.Fill(ReturnValue)
        Return ReturnValue

    End Function


    Public Function GetPartTable(ByVal SelectCommand As String) As DataTable
        ' The text is run as given, without parameters.
        Return FillTable(New SqlCommand(SelectCommand, m_Connection))
    End Function

    Private Function IdCommand(ByVal Command As String, ByVal Id As Object) As SqlCommand
        Dim IdSelect As New SqlCommand(Command, m_Connection)
        ' Every id query binds its value to @id. AddWithValue takes the SQL type from the .NET
        ' value, including DBNull.Value.
        IdSelect.Parameters.AddWithValue("@id", Id)
        Return IdSelect
    End Function

    Private Shared Function FillTable(ByVal SelectCommand As SqlCommand) As DataTable
        Dim ReturnValue As New DataTable
        Dim Adapter As New SqlDataAdapter(SelectCommand)
        Adapter.Fill(ReturnValue)
        Return ReturnValue
    End Function


    '
    ' Datasatz sperren zum Editieren
    '
    Public Sub LockRecord(ByVal TableName As String, ByVal id As Long)
        ' The update lock is held until UnLockRecord ends the transaction.
        Dim Begin As New SqlCommand("BEGIN TRANSACTION", m_Connection)
        Begin.ExecuteNonQuery()
        ' The select is executed without reading rows, only to take an update lock on the row
        ' inside the transaction just begun.
        IdCommand("select * from " & TDatabase.QuoteName(TableName) & " with (UPDLOCK, ROWLOCK) where [id]=@id", id).ExecuteNonQuery()
    End Sub
    '
    ' Datasatz freigeben zum Editieren
    '
    Public Sub UnLockRecord(ByVal TableName As String, ByVal ud As Long)
        Dim Commit As New SqlCommand("COMMIT TRANSACTION", m_Connection)
        Commit.ExecuteNonQuery()
    End Sub
    '
    ' datensatz zurück liefern
    '
    Public Function GetEntry(ByVal TableName As String, ByVal Id As Long) As DataRow
        Dim Entry As DataTable = FillTable(IdCommand("select * from " & TDatabase.QuoteName(TableName) & " where [id]=@id", Id))
        ' No matching row gives Nothing; otherwise the first row returned is used.
        If Entry.Rows.Count = 0 Then Return Nothing
        Return Entry.Rows(0)
    End Function
    '
    'nächsten datensatz suchen zuerst mit Lastitem null, das erste item mit nextitem abfragen
    ' dann lastitem setzen und wieder nextitem lesen ... bis nextitem up nothing liefert
    'ähnlich einem DataReader
    '
    Public Function GetNextEntry(ByVal TableName As Object, ByVal LastItem As Object, ByRef NextItem As Object) As DataRow
        Dim Command As String = "select top 1 * from " & TDatabase.QuoteName(TableName)
        If LastItem IsNot Nothing Then Command &= " where [id]>@id"
        ' On the first call, LastItem Nothing gives select top 1 ... order by [id], with @id bound
        ' to DBNull but not referenced, and returns the lowest id. With LastItem 5 the where
        ' clause picks the smallest id above 5.
        Dim Entry As DataTable = FillTable(IdCommand(Command & " order by [id]", If(LastItem, DBNull.Value)))
        If Entry.Rows.Count = 0 Then
            NextItem = Nothing
            Return Nothing
        End If
        ' The caller passes NextItem back as LastItem. An empty result sets it to Nothing, which
        ' ends the walk.
        NextItem = Entry.Rows(0)("id")
        Return Entry.Rows(0)
    End Function


    '
    'Datenbank verbindung schliessen
    '
    Public Sub Close()
        If Me.IsOpen Then
            m_Connection.Close()
            m_IsOpen = False
        End If


    End Sub

End Class
