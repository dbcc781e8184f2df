''' <summary>
''' Keeps one open AcesFile per file name, exposed to COM through IAceLibrary, and manages the
''' per-file temp folders under the system temp path. Open and RecoverAndOpen register a new file
''' only when its own Open or Recover succeeds. They also subscribe to its FileNameChanged event, so
''' OnNameChangedEventHandler can move it to its new key. Close closes and unregisters it. A temp
''' folder counts as in use while its _lockfile cannot be deleted, which both the recovery check and
''' RemoveTempFolders rely on.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.Guid("EAFF193C-013C-4C6A-9047-44C67957A333")> _
Public Class AcesLibrary
    Implements IAceLibrary

    ''' <summary>
    ''' Open files keyed by the exact name string passed in. With the default comparer, names that
    ''' differ in case or path form are separate entries.
    ''' </summary>
    Private mLibrary As Dictionary(Of String, AcesFile)

#Region "Public Methods"

    Public Sub New()
        mLibrary = New Dictionary(Of String, AcesFile)
    End Sub

    Public ReadOnly Property TempFilePrefix() As String Implements IAceLibrary.TempFilePrefix
        Get
            Return AcesFile.TempFilePrefix
        End Get
    End Property

    ''' <summary>
    ''' A second call for a name already registered returns the cached instance and ignores the
    ''' password given.
    ''' </summary>
    Public Function Open(ByVal fileName As String, ByVal password As String) As AcesFile Implements IAceLibrary.Open
        Dim myAcesFile As AcesFile

        If Not mLibrary.ContainsKey(fileName) Then
            myAcesFile = New AcesFile(Me, fileName, password)

            If myAcesFile.Open() Then
                mLibrary.Add(fileName, myAcesFile)
                AddHandler myAcesFile.FileNameChanged, AddressOf OnNameChangedEventHandler

            Else
                ' A file that fails to open is not registered, so a later call starts again from
                ' scratch.
                Return Nothing
            End If

        Else
            myAcesFile = mLibrary(fileName)
        End If

        Return myAcesFile
    End Function

    ''' <summary>
    ''' Returns True whether or not the name was open, and an unknown name does nothing.
    ''' </summary>
    Public Function Close(ByVal fileName As String, Optional ByVal keepTempFiles As Boolean = False) As Boolean Implements IAceLibrary.Close
        If mLibrary.ContainsKey(fileName) Then
            mLibrary(fileName).Close(keepTempFiles)
            mLibrary.Remove(fileName)
        End If

        Return True
    End Function

    Public Function FileOpened(ByVal fileName As String) As Boolean Implements IAceLibrary.FileOpened
        Return mLibrary.ContainsKey(fileName)
    End Function

    Public Function HasContentToRecover(ByVal fileName As String) As Boolean Implements IAceLibrary.HasContentToRecover
        ' The lock check looks in the folder that holds the file itself, not in a folder under the
        ' temp path.
        Dim tempDirectory As String = System.IO.Path.GetDirectoryName(fileName)

        ' HasLockFileOpen may delete a stale lock file here as a side effect.
        If HasLockFileOpen(tempDirectory) Then
            Return False
        End If

        Return AcesFile.HasContentToRecover(fileName)
    End Function

    ''' <summary>
    ''' Unlike HasContentToRecover, no lock check is made, and recovery opens with an empty
    ''' password.
    ''' </summary>
    Public Function RecoverAndOpen(ByVal fileName As String) As AcesFile Implements IAceLibrary.RecoverAndOpen
        If AcesFile.HasContentToRecover(fileName) = False Then
            Return Nothing
        End If

        Dim myAcesFile As AcesFile
        If Not mLibrary.ContainsKey(fileName) Then
            myAcesFile = New AcesFile(Me, fileName, "")

            If myAcesFile.Recover() Then
                mLibrary.Add(fileName, myAcesFile)
                AddHandler myAcesFile.FileNameChanged, AddressOf OnNameChangedEventHandler
            Else
                Return Nothing
            End If
        Else
            myAcesFile = mLibrary(fileName)
        End If

        Return myAcesFile
    End Function

#End Region
#Region "Private Methods"

    Public Sub OnNameChangedEventHandler(ByVal sender As Object, ByVal e As AcesFile.FileNameChangeEventArgs)
        ' Re-keys the registered file when it renames itself. Dictionary.Add throws if another
        ' file already holds the new name.
        If mLibrary.ContainsKey(e.OriginalFileName) Then
            Dim myAcefile As AcesFile = mLibrary(e.OriginalFileName)
            If myAcefile IsNot Nothing Then
                mLibrary.Remove(e.OriginalFileName)
                mLibrary.Add(e.NewFileName, myAcefile)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes leftover temp folders whose names start with TempFilePrefix. Locked folders are
    ''' kept. Otherwise forceRemove deletes them, and without it only folders lacking a KEEP marker
    ''' file go. Any exception quietly ends the whole scan, so the folders after the failing one
    ''' wait for a later call.
    ''' </summary>
    Public Sub RemoveTempFolders(ByVal forceRemove As Boolean) Implements IAceLibrary.RemoveTempFolders
        Dim newFileName As String = System.IO.Path.GetTempPath & TempFilePrefix
        Dim tempDirectories() As String
        Dim tempDirectory As String
        Dim myException As System.Exception

        Try
            tempDirectories = System.IO.Directory.GetDirectories(System.IO.Path.GetTempPath, TempFilePrefix & "*")

            For Each tempDirectory In tempDirectories
                'Only remove directory if the lock file does not exist on the directory
                ' This is VERY important, since we do not want to remove the temp folder
                ' if Aceit8 has the database open.
                If HasLockFileOpen(tempDirectory) = False Then
                    'If forceRemove = true, then remove the temp files even if the .rec file exists
                    ' otherwise, we want to only delete the temp files if the associated rec file has been deleted
                    If forceRemove = True Then
                        AcesFile.DeleteDirectory(tempDirectory)
                    ElseIf System.IO.File.Exists(System.IO.Path.Combine(tempDirectory, "KEEP")) = False Then
                        AcesFile.DeleteDirectory(tempDirectory)
                    End If
                End If
            Next
        Catch myException
            'In general, nothing here.  We will just try again later.  If it fails,
            ' we just won't remove the temp folder.  No harm done.
        End Try
    End Sub

    ''' <summary>
    ''' Deleting the KEEP marker lets the next non-forced RemoveTempFolders delete this folder.
    ''' Failures are ignored.
    ''' </summary>
    Public Sub RemoveKeepFlag(ByVal tempPath As String) Implements IAceLibrary.RemoveKeepFlag
        If System.IO.Directory.Exists(tempPath) Then
            Dim keepFileName As String = System.IO.Path.Combine(tempPath, "KEEP")
            Try
                If System.IO.File.Exists(keepFileName) Then
                    System.IO.File.Delete(keepFileName)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' A lock file that can be deleted is taken as stale and removed. Only a failed delete, such as
    ''' when another process holds the file open, reports the folder as locked. No lock file means
    ''' not locked.
    ''' </summary>
    Private Function HasLockFileOpen(ByVal TempDirectory As String) As Boolean
        Dim lockFileName As String
        lockFileName = System.IO.Path.Combine(TempDirectory, "_lockfile")

        If System.IO.File.Exists(lockFileName) Then
            Try
                Dim fileInformation As System.IO.FileInfo

                fileInformation = New System.IO.FileInfo(lockFileName)
                fileInformation.Delete()
            Catch ex As Exception
                Return True
            End Try
        End If

        Return False
    End Function

#End Region

End Class
