Imports Xceed.FileSystem
Imports Xceed.Zip

''' <summary>
''' Binds a FileSource to its file system item: a file or folder on disk, an item in memory, or a
''' file or folder inside a zip archive. For an archive it also holds the opened archive, whose
''' changes are written when the archive is saved.
''' </summary>
Friend Class FileWrapper
    Implements IDisposable

    ''' <summary>An archive held inside another archive could not be read with the password given.</summary>
    Friend Class ContainedZipPasswordException
        Inherits Exception

        Public Sub New(ByVal inner As Exception)
            MyBase.New(inner.Message, inner)
        End Sub
    End Class

    Private mItem As FileSystemItem
    Private ReadOnly mType As SourceTypeEnum
    Private mZip As ZipArchive
    Private mZipDecryptionPassword As String = String.Empty
    Private mZipEncryptionPassword As String = String.Empty

    Public Sub New(ByVal item As FileSystemItem, ByVal type As SourceTypeEnum)
        mItem = item
        mType = type
    End Sub

#Region "Properties"

    Public ReadOnly Property Name() As String
        Get
            Return mItem.Name
        End Get
    End Property

    Public ReadOnly Property IsArchive() As Boolean
        Get
            Return mType = SourceTypeEnum.Archive
        End Get
    End Property

    ''' <summary>True for an item inside an archive.</summary>
    Public ReadOnly Property IsArchived() As Boolean
        Get
            Return TypeOf mItem Is ZippedFile OrElse TypeOf mItem Is ZippedFolder
        End Get
    End Property

    Public ReadOnly Property IsEncrypted() As Boolean
        Get
            Return TypeOf mItem Is ZippedFile AndAlso CType(mItem, ZippedFile).Encrypted
        End Get
    End Property

    ''' <summary>True for an item that is not on disk (in memory or inside an archive).</summary>
    Public ReadOnly Property IsMemory() As Boolean
        Get
            Return Not (TypeOf mItem Is DiskFile OrElse TypeOf mItem Is DiskFolder)
        End Get
    End Property

    ''' <summary>Archives and folders hold their children in a folder of their own.</summary>
    Public ReadOnly Property HasWorkingFolder() As Boolean
        Get
            Return mType = SourceTypeEnum.Archive OrElse mType = SourceTypeEnum.Folder
        End Get
    End Property

    Public Property ZipDecryptionPassword() As String
        Get
            Return mZipDecryptionPassword
        End Get
        Set(ByVal value As String)
            mZipDecryptionPassword = value
            ApplyPasswords()
        End Set
    End Property

    Public Property ZipEncryptionPassword() As String
        Get
            Return mZipEncryptionPassword
        End Get
        Set(ByVal value As String)
            mZipEncryptionPassword = value
            ApplyPasswords()
        End Set
    End Property

#End Region

#Region "Files"

    Public Shared Function ReadFileBytes(ByVal file As AbstractFile) As Byte()
        Return file.ReadAllBytes()
    End Function

    Public Shared Sub WriteFileBytes(ByVal file As AbstractFile, ByVal bytes As Byte())
        file.WriteAllBytes(bytes)
    End Sub

    ''' <summary>
    ''' The file's bytes, Nothing for a file not there yet (a new one); a wrong password for a file
    ''' inside an archive is refused.
    ''' </summary>
    Public Function ReadFileBytes() As Byte()
        If Not mItem.Exists Then Return Nothing
        Try
            Return ReadFileBytes(CType(mItem, AbstractFile))
        Catch ex As InvalidDecryptionPasswordException
            Throw New InvalidPasswordException("The data could not be decrypted with the supplied password.")
        End Try
    End Function

    Public Sub WriteFileBytes(ByVal bytes As Byte())
        WriteFileBytes(CType(mItem, AbstractFile), bytes)
    End Sub

    ''' <summary>Makes the file, empty, if it is not there yet.</summary>
    Public Sub CreateWorkingFile()
        If Not mItem.Exists Then WriteFileBytes(New Byte() {})
    End Sub

#End Region

#Region "Folders and archives"

    ''' <summary>Makes the folder or archive if it is not there yet; True when it was made now.</summary>
    Public Function CreateWorkingFolder() As Boolean
        If mZip IsNot Nothing OrElse mItem.Exists Then Return False
        If TypeOf mItem Is AbstractFolder Then CType(mItem, AbstractFolder).Create()
        Return True
    End Function

    ''' <summary>Opens the archive, once, reporting each entry read to progress.</summary>
    Public Sub OpenZipArchive(ByVal progress As IBroadcastsProgress)
        If mZip Is Nothing Then
            Dim catcher As New ProgressCatcher(ProgressCatcher.EventFlags.ReadingZip, AddressOf progress.ProgressionCallback)
            Try
                mZip = New ZipArchive(catcher.Events, CType(mItem, AbstractFile))
            Catch ex As InvalidDecryptionPasswordException
                Throw New ContainedZipPasswordException(ex)
            End Try
            ApplyPasswords()
        End If
    End Sub

    ''' <summary>Writes the archive into its file, reporting the bytes written to progress.</summary>
    Public Sub SaveZipArchive(ByVal progress As IBroadcastsProgress)
        If mZip Is Nothing Then OpenZipArchive(progress)
        Dim catcher As New ProgressCatcher(ProgressCatcher.EventFlags.BuildingZip, AddressOf progress.ProgressionCallback)
        mZip.Events = catcher.Events
        mZip.Save()
    End Sub

    ''' <summary>The items in the folder or archive (a file holds none); with recursive, those of its subfolders too.</summary>
    Public Function GetFileSystemItems(ByVal recursive As Boolean) As FileSystemItem()
        If Not HasWorkingFolder Then Return New FileSystemItem() {}
        Return Folder.GetItems(recursive)
    End Function

    ''' <summary>
    ''' Puts the child's item into this folder or archive under name, unless it is already there,
    ''' and binds the child to the new item.
    ''' </summary>
    Public Sub Realize(ByVal child As FileWrapper, ByVal name As String)
        If child Is Nothing Then Return
        If child.mItem.ParentFolder Is Folder AndAlso child.mItem.Name = name Then Return
        child.mItem = Copy(child.mItem, Folder, name)
        child.ApplyPasswords()
    End Sub

    ''' <summary>Changes to a folder or archive are kept until the batch ends (EndUpdate).</summary>
    Public Sub BeginBatchUpdate()
    End Sub

    Public Sub EndBatchUpdate()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mZip = Nothing
    End Sub

#End Region

    Private ReadOnly Property Folder() As AbstractFolder
        Get
            If mType = SourceTypeEnum.Archive Then Return mZip
            Return CType(mItem, AbstractFolder)
        End Get
    End Property

    Private Shared Function Copy(ByVal item As FileSystemItem, ByVal folder As AbstractFolder, ByVal name As String) As FileSystemItem
        If TypeOf item Is AbstractFile Then
            Dim file As AbstractFile = folder.CreateFile(name)
            If item.Exists Then file.WriteAllBytes(CType(item, AbstractFile).ReadAllBytes())
            Return file
        End If
        Dim subfolder As AbstractFolder = folder.CreateFolder(name)
        For Each subitem As FileSystemItem In CType(item, AbstractFolder).GetItems(False)
            Copy(subitem, subfolder, subitem.Name)
        Next
        Return subfolder
    End Function

    ''' <summary>An archive's passwords serve its files; a file's own serve it alone.</summary>
    Private Sub ApplyPasswords()
        If mZip IsNot Nothing Then
            mZip.DefaultDecryptionPassword = mZipDecryptionPassword
            mZip.DefaultEncryptionPassword = mZipEncryptionPassword
        End If
        If TypeOf mItem Is ZippedFile Then
            With CType(mItem, ZippedFile)
                If mZipDecryptionPassword <> String.Empty Then .DecryptionPassword = mZipDecryptionPassword
                If mZipEncryptionPassword <> String.Empty Then .EncryptionPassword = mZipEncryptionPassword
            End With
        End If
    End Sub

End Class
