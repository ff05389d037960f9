''' <summary>
''' Holds a lock by creating a text file named by InstanzName through TFile and keeping it open.
''' TryLock first makes the file's directories and deletes any older lock file, then opens a new
''' one. The lock lasts until ReleaseLock closes that file.
''' </summary>
Public Class TLockFile
    Dim m_LockFile As TFile = Nothing
    ''' <summary>
    ''' A relative name, so by default the lock file is created in the current working directory.
    ''' </summary>
    Dim m_InstanzName As String = "TLockFile.lck"


    Public Property LockFile() As TFile
        Get
            Return m_LockFile
        End Get
        Set(ByVal value As TFile)
            m_LockFile = value
        End Set
    End Property

    Public Property InstanzName() As String
        Get
            Return m_InstanzName
        End Get
        Set(ByVal value As String)
            m_InstanzName = value
        End Set
    End Property
    ''' <summary>Try to create a lock file. An existing lockfile is deleted first
    ''' </summary>
    Public Function TryLock() As Integer
        Dim Okay As Boolean = True
        Dim LockDir As String

        LockDir = TFile.GetDirectoryNameWithoutFilename(InstanzName)
        TFile.CheckDir(LockDir)
        If TFile.Exists(InstanzName) = True Then
            ' If an older lock file cannot be deleted, for example while another instance still
            ' holds it open, locking fails with 0.
            Okay = TFile.Delete(InstanzName)
            If Okay = False Then
                Return False
            End If
        End If
        LockFile = New TFile(InstanzName, TFile.FileOpenMode.Create, TFile.FileType.Text)
        ' True and False become -1 and 0 in this Integer result.
        If LockFile IsNot Nothing AndAlso LockFile.IsOpen() Then
            Return True
        Else
            Return False
        End If

    End Function
    ''' <summary>Release LockFile
    ''' </summary>
    Public Sub ReleaseLock()
        If LockFile IsNot Nothing Then
            LockFile.Close()
            LockFile = Nothing
        End If

    End Sub

End Class
