' Represents a file, folder or archive as a tree of sources, each lazily bound to a FileWrapper
' around a disk or in-memory file-system item. Children of archives and folders are read from the
' wrapper the first time Children is read. A file's bytes are read once and cached; SetData only
' changes the cache, marks the source modified and broadcasts. Commit opens batch updates from the
' outermost ancestor down to this source, writes files or commits loaded children, then unwinds
' with EndUpdate, which realizes children in the wrapper, deletes stray items and saves archives.
' Option Compare Text makes every string = in this file case-insensitive, including name and
' extension matching.
Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Broadcasting
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Progress

Imports VB = Microsoft.VisualBasic

#Region "ISourceCollection"

''' <summary>
''' Dual COM interface, so COM clients can call the collection both early- and late-bound.
''' </summary>
<ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("9978CF20-0ABF-49B8-B402-6EE0600BA39E")> _
Public Interface ISourceCollection
    Inherits System.Collections.ICollection
#Region "Properties"

    ''' <summary>
    ''' Gets the number of items currently in the collection.
    ''' </summary>
    ReadOnly Property Count() As Integer
#End Region

#Region "Indexers"
    ''' <summary>
    ''' Default member, so VB callers can write sources(i) and COM clients see it as the default
    ''' property.
    ''' </summary>
    Default ReadOnly Property Item(ByVal Index As Integer) As SourceBase
#End Region

#Region "Methods"

    ''' <summary>
    ''' Removes an item from the collection.
    ''' </summary>
    Sub Remove(ByVal Source As SourceBase)

    ''' <summary>
    ''' Removes an item from the collection.
    ''' </summary>
    Sub RemoveAt(ByVal Index As Integer)

    ''' <summary>
    ''' Removes all items from the collection.
    ''' </summary>
    Sub Clear()

    ''' <summary>
    ''' Returns the index of an item in the collection.
    ''' </summary>
    Function IndexOf(ByVal Source As SourceBase) As Integer

    Function Find(ByVal Name As String) As SourceBase
#End Region

End Interface
#End Region

#Region "ISourceEvents"

''' <summary>
''' Exposes the Reloading event of a source to COM clients as a dual interface.
''' </summary>
<ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("9B681C23-3839-43F9-8F8D-824514519177")> _
Public Interface ISourceEvents
    Event Reloading(ByVal Sender As Object, ByVal e As CancelEventArgs)
End Interface
#End Region

#Region "SourceTypeEnum"
''' <summary>
''' Specifies an input/output source/destination.
''' </summary>
<ComVisible(True)> _
Public Enum SourceTypeEnum

    ''' <summary>
    ''' An archive containing a file system.
    ''' </summary>
    Archive = 1

    ''' <summary>
    ''' A folder in a file system.
    ''' </summary>
    Folder = 2

    ''' <summary>
    ''' Only sources of this type hold bytes; GetData, SetData, ImportFile and ExportFile throw
    ''' InvalidOperationException for the other two types.
    ''' </summary>
    File = 3

    ''' <summary>The names Librarian uses: a library package is an archive, a directory (or the folder an inflation library keeps its sets in) a folder, a text file a file.</summary>
    Package = Archive
    ''' <summary>
    ''' Aliases share their target's value, so a test such as Type = SourceTypeEnum.Archive is also
    ''' true for Package, Library and Executable; each is the same enum value.
    ''' </summary>
    Library = Archive
    Executable = Archive
    PathTypePair = Folder
    ''' <summary>
    ''' PathTypePair and Directory are Folder (2), and TextFile and Path are File (3), under other
    ''' names.
    ''' </summary>
    Directory = Folder
    TextFile = File
    Path = File
End Enum
#End Region

#Region "TextEncodingEnum"
''' <summary>
''' Specifies the text encoding.
''' </summary>
<ComVisible(True)> _
Public Enum TextEncodingEnum

    ''' <summary>
    ''' Indicates that the source is binary data and has no encoding.
    ''' </summary>
    [Default] = 0

    ''' <summary>
    ''' American Standard Code for Information Interchange.
    ''' </summary>
    ASCII = 1

    ''' <summary>
    ''' UCS Transformation Format 7.
    ''' </summary>
    ''' <remarks>
    ''' http://en.wikipedia.org/wiki/UTF-7
    ''' </remarks>
    UTF7 = 2

    ''' <summary>
    ''' UCS Transformation Format 8.
    ''' </summary>
    ''' <remarks>
    ''' http://en.wikipedia.org/wiki/UTF-8
    ''' </remarks>
    UTF8 = 3

    ''' <summary>
    ''' Unicode.
    ''' </summary>
    Unicode = 4

    ''' <summary>
    ''' Big-Endian Unicode.
    ''' </summary>
    ''' <remarks>
    ''' http://en.wikipedia.org/wiki/Unicode
    ''' </remarks>
    BigEndianUnicode = 5

End Enum
#End Region

#Region "FileSource Class"

<ComVisible(True), Guid("15EFA255-423E-44EA-B02B-7E25D0F9408E")> _
Partial Public Class FileSource
    Inherits SourceBase
#Region "Events"
    Implements IFileSource, IBroadcastsProgress
#End Region

#Region "Helper Methods"

    ''' <summary>
    ''' Without recursion, only the source itself counts. With recursion, the walk climbs through
    ''' Folder parents until it reaches an Archive (True) or a File or the root (False, from the
    ''' missing Return). Example: a folder inside a folder inside an archive gives True; a disk
    ''' folder with no archive above gives False.
    ''' </summary>
    Private Shared Function IsArchive(ByVal source As SourceBase, ByVal recursive As Boolean) As Boolean
        If source IsNot Nothing Then
            If source.Type = SourceTypeEnum.Archive Then
                Return True
            ElseIf recursive AndAlso source.Type = SourceTypeEnum.Folder Then
                Return IsArchive(source.Parent, True)
            End If
        End If
    End Function

    ''' <summary>
    ''' Picks the item kind for a new wrapper. type is ByRef: when it is not a defined member, the
    ''' item is found by probing the disk, and type is set from what is found there.
    ''' </summary>
    Private Shared Function GetFileSystemItem( _
        ByVal parent As SourceBase, _
        ByVal fullName As String, _
        ByRef type As SourceTypeEnum _
    ) As Xceed.FileSystem.FileSystemItem

        If Util.[Enum].IsDefined(type) Then

            ' Anything under an archive, or with no name at all, is kept in memory rather than on
            ' disk.
            If (parent IsNot Nothing AndAlso IsArchive(parent, True)) _
                OrElse (fullName = String.Empty) Then
                'This file will be in memory.
                If type = SourceTypeEnum.Folder Then
                    Return New Xceed.FileSystem.MemoryFolder()
                Else
                    Return New Xceed.FileSystem.MemoryFile()
                End If
            ElseIf parent Is Nothing OrElse parent.Type = SourceTypeEnum.Folder Then
                'This file will be on disk.
                If type = SourceTypeEnum.File Then
                    Return New Xceed.FileSystem.DiskFile(fullName)
                ElseIf type = SourceTypeEnum.Archive Then
                    ' An archive on disk is one file; the caller passes the Archive type to
                    ' FileWrapper alongside it.
                    Return New Xceed.FileSystem.DiskFile(fullName)
                ElseIf type = SourceTypeEnum.Folder Then
                    Return New Xceed.FileSystem.DiskFolder(fullName)
                End If
            End If
        Else

            ' An unknown type can only be resolved from the disk, so it is allowed only at the
            ' root or under a folder with no archive above it.
            If parent Is Nothing OrElse ( _
                parent.Type = SourceTypeEnum.Folder AndAlso Not IsArchive(parent, True) _
            ) Then

                Dim file As New IO.FileInfo(fullName)
                ' Files are checked before directories. The type comes from the extension, e.g.
                ' data.zip gives Archive and notes.txt gives File. When neither exists, Nothing is
                ' returned and type stays undefined.
                If file.Exists Then
                    type = FileSource.GetFileType( _
                        Files.GetExtension(fullName) _
                    )
                    Return New Xceed.FileSystem.DiskFile(fullName)
                End If

                Dim directory As New IO.DirectoryInfo(fullName)
                If directory.Exists Then
                    type = SourceTypeEnum.Folder
                    Return New Xceed.FileSystem.DiskFolder(fullName)
                End If
            Else
                ' Under a file or archive parent, nothing on disk can tell the type.
                Throw New InvalidOperationException()
            End If
        End If
    End Function

    ''' <summary>
    ''' Other item kinds fall through to 0, which is not a defined SourceTypeEnum member.
    ''' </summary>
    Private Shared Function GetFileSystemItemType(ByVal fileSystemItem As Xceed.FileSystem.FileSystemItem) As SourceTypeEnum
        If TypeOf fileSystemItem Is Xceed.FileSystem.AbstractFile Then
            Return FileSource.GetFileType(Files.GetExtension(fileSystemItem.Name))
        ElseIf TypeOf fileSystemItem Is Xceed.FileSystem.AbstractFolder Then
            Return SourceTypeEnum.Folder
        End If
    End Function

    ''' <summary>
    ''' Compares the extension as Files.GetExtension returns it; under Option Compare Text, ZIP and
    ''' Zip also give Archive.
    ''' </summary>
    Friend Shared Function GetFileType(ByVal extension As String) As SourceTypeEnum
        If extension = "aceit" OrElse extension = "zip" OrElse _
            extension = "definitions" OrElse extension = "archive" OrElse extension = "attachments" Then
            Return SourceTypeEnum.Archive
        Else
            Return SourceTypeEnum.File
        End If
    End Function

    ''' <summary>
    ''' Returns the first FileSource whose name matches case-insensitively; items of other types are
    ''' skipped. If the type is defined and the first name match has another type, it throws instead
    ''' of searching on. With no match it returns Nothing.
    ''' </summary>
    Public Shared Function FindFileSource( _
        ByVal items As System.Collections.IEnumerable, _
        ByVal name As String, _
        ByVal type As SourceTypeEnum _
    ) As FileSource

        For Each item As Object In items
            If TypeOf item Is FileSource Then
                Dim source As FileSource = CType(item, FileSource)
                If source.Name = name Then
                    If Not Util.[Enum].IsDefined(type) OrElse source.Type = type Then
                        Return source
                    Else
                        Throw New InvalidOperationException()
                    End If
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Like the overload above, but Path must also match, so equal names in different folders are
    ''' told apart.
    ''' </summary>
    Public Shared Function FindFileSource( _
        ByVal items As System.Collections.IEnumerable, _
        ByVal path As String, _
        ByVal name As String, _
        ByVal type As SourceTypeEnum _
    ) As FileSource

        For Each item As Object In items
            If TypeOf item Is FileSource Then
                Dim source As FileSource = CType(item, FileSource)
                If source.Name = name AndAlso source.Path = path Then
                    If Not Util.[Enum].IsDefined(type) OrElse source.Type = type Then
                        Return source
                    Else
                        Throw New InvalidOperationException()
                    End If
                End If
            End If
        Next
    End Function

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Runs once per process, before the first FileSource is created, so the file-system library is
    ''' initialized before any item is built.
    ''' </summary>
    Shared Sub New()
        [Global].InitializeXceed()
    End Sub

    ''' <summary>
    ''' mType is still 0 here, so binding probes the disk and sets mType. Example: an existing x.zip
    ''' becomes Archive. With nothing on disk, the wrapper stays Nothing and mType stays 0.
    ''' </summary>
    Sub New(ByVal fullName As String)
        MyBase.New()
        ' -1 means no progress group has been taken yet. UpdateProgress broadcasts only once
        ' AddListener has stored a group id of 0 or more.
        mProgressBroadcastGroupId = -1
        SplitFullName(fullName)
        BindToFileWrapper()
    End Sub

    Sub New(ByVal path As String, ByVal name As String)
        MyBase.New()
        mProgressBroadcastGroupId = -1
        mPath = path
        mName = name
        BindToFileWrapper()
    End Sub

    ''' <summary>
    ''' The typed constructors do not bind. Binding waits for the first GetData, Children, Commit or
    ''' key change on a bound source.
    ''' </summary>
    Sub New(ByVal path As String, ByVal name As String, ByVal type As SourceTypeEnum)
        MyBase.New()
        mProgressBroadcastGroupId = -1
        If Util.[Enum].IsDefined(type) Then
            mType = type
        Else
            Throw New ArgumentException("type")
        End If
        mPath = path
        mName = name
    End Sub

    Sub New(ByVal fullName As String, ByVal type As SourceTypeEnum)
        MyBase.New()
        mProgressBroadcastGroupId = -1
        If Util.[Enum].IsDefined(type) Then
            mType = type
        Else
            Throw New ArgumentException("type")
        End If
        SplitFullName(fullName)
    End Sub

    ''' <summary>
    ''' A child's path is its parent's FullName, so FullName builds the nested name from that path
    ''' and the child's name.
    ''' </summary>
    Private Sub New(ByVal parent As SourceBase, ByVal name As String, ByVal type As SourceTypeEnum)
        MyBase.New(parent)
        mProgressBroadcastGroupId = -1
        If Util.[Enum].IsDefined(type) Then
            mType = type
        Else
            Throw New ArgumentException("type")
        End If

        If parent IsNot Nothing Then
            mPath = parent.FullName
        End If
        mName = name
    End Sub

    ''' <summary>
    ''' Wraps an item listed by the parent's wrapper. The type comes from the item, and the wrapper
    ''' is set at once, so no later lookup by name is needed.
    ''' </summary>
    Private Sub New(ByVal parent As FileSource, ByVal fileSystemItem As Xceed.FileSystem.FileSystemItem)
        MyBase.New(parent)
        mProgressBroadcastGroupId = -1
        If parent IsNot Nothing Then
            mPath = parent.FullName
        End If
        mName = fileSystemItem.Name
        mType = FileSource.GetFileSystemItemType(fileSystemItem)
        mFileWrapper = New FileWrapper(fileSystemItem, mType)
    End Sub

#End Region

#Region "ISource"

    Public Overrides ReadOnly Property Type As SourceTypeEnum Implements IFileSource.Type
        Get
            Return mType
        End Get
    End Property

    Public Overrides ReadOnly Property Name As String Implements IFileSource.Name
        Get
            Return mName
        End Get
    End Property

    Public Overrides Property IsModified As Boolean Implements IFileSource.IsModified
        Get
            Return mIsModified
        End Get
        Set(ByVal value As Boolean)
            mIsModified = value
        End Set
    End Property

    ''' <summary>
    ''' UseDefault means not bound yet, so whether the source is archived is unknown.
    ''' </summary>
    Public ReadOnly Property IsArchived As TriState Implements IFileSource.IsArchived
        Get
            If mFileWrapper IsNot Nothing Then
                Return Convert.ToTriState(mFileWrapper.IsArchived)
            Else
                Return TriState.UseDefault
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only files report encryption; archives and folders give UseDefault even when bound.
    ''' </summary>
    Public ReadOnly Property IsEncrypted As TriState Implements IFileSource.IsEncrypted
        Get
            If mFileWrapper IsNot Nothing Then
                If mType = SourceTypeEnum.File Then
                    Return Convert.ToTriState(mFileWrapper.IsEncrypted)
                Else
                    Return TriState.UseDefault
                End If
            Else
                Return TriState.UseDefault
            End If
        End Get
    End Property

    ''' <summary>
    ''' Whether the keys' passwords are handed to the wrapper now: only once it is bound, and only
    ''' for an archive or an archived file.
    ''' </summary>
    Private ReadOnly Property PasswordsReachWrapper As Boolean
        Get
            Return mFileWrapper IsNot Nothing AndAlso (mType = SourceTypeEnum.Archive OrElse (mType = SourceTypeEnum.File AndAlso mFileWrapper.IsArchived))
        End Get
    End Property

    Public Property DecryptionKey As Cryptography.KeyBase Implements IFileSource.DecryptionKey
        Get
            Return mDecryptionKey
        End Get
        Set(ByVal value As KeyBase)
            If TypeOf value Is PasswordKey Then
                ' Passwords reach the wrapper only for archives and archived files. Other key
                ' types are only stored, and so is any key of a source not bound yet: binding
                ' hands an archive its stored keys.
                If PasswordsReachWrapper Then
                    mFileWrapper.ZipDecryptionPassword = CType(value, PasswordKey).Password
                End If
            ElseIf value Is Nothing Then
                If PasswordsReachWrapper Then
                    mFileWrapper.ZipDecryptionPassword = String.Empty
                End If
            End If

            ' Checked before the assignment: keys that were the same object, or an empty
            ' encryption key, follow the decryption key unless encryption was turned off by
            ' setting EncryptionKey to Nothing.
            Dim syncRequired As Boolean = Not mEncryptionDisabled AndAlso _
                (mEncryptionKey Is mDecryptionKey OrElse mEncryptionKey Is Nothing)
            mDecryptionKey = value

            If syncRequired Then
                ' Example: with both keys Nothing, setting DecryptionKey = K runs EncryptionKey =
                ' K. There, mDecryptionKey is already K and mEncryptionKey is still Nothing, so
                ' its sync test is False and the recursion stops with both keys K.
                EncryptionKey = value
            End If
        End Set
    End Property

    Public Property EncryptionKey As Cryptography.KeyBase Implements IFileSource.EncryptionKey
        Get
            Return mEncryptionKey
        End Get

        Set(ByVal value As KeyBase)
            ' Only a non-null key turns encryption back on; after that, DecryptionKey changes sync
            ' into it again.
            If value IsNot Nothing Then
                mEncryptionDisabled = False

                If TypeOf value Is PasswordKey Then
                    If PasswordsReachWrapper Then
                        mFileWrapper.ZipEncryptionPassword = CType(value, PasswordKey).Password
                    End If
                End If

                ' Mirror of the decryption side. Example: with both keys Nothing, EncryptionKey =
                ' K sets DecryptionKey = K, whose test sees two different objects (K and Nothing)
                ' and stops.
                Dim syncRequired As Boolean = (mDecryptionKey Is mEncryptionKey OrElse mDecryptionKey Is Nothing)
                mEncryptionKey = value

                If syncRequired Then
                    DecryptionKey = value
                End If
            Else
                ' Turning encryption off stops DecryptionKey from copying into EncryptionKey. The
                ' decryption key itself is kept.
                mEncryptionDisabled = True
                mEncryptionKey = Nothing

                If PasswordsReachWrapper Then
                    mFileWrapper.ZipEncryptionPassword = String.Empty
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Lazy expansion: the first read binds and opens an archive, then wraps each item listed by
    ''' the wrapper as a child. Once the flag is set, later reads return the stored collection and
    ''' do not look at the file system again. If binding fails, the next read tries again. A wrong
    ''' archive password surfaces here as InvalidPasswordException.
    ''' </summary>
    Public Overrides ReadOnly Property Children As SourceCollection Implements IFileSource.Children
        Get
            Dim collection As SourceCollection = MyBase.Children
            If Not mHasExpandedChildren AndAlso BindToFileWrapper(True) Then
                mHasExpandedChildren = True
                Dim newChildren As New ArrayList
                For Each item As Xceed.FileSystem.FileSystemItem In _
                    mFileWrapper.GetFileSystemItems(False)
                    newChildren.Add(New FileSource(Me, item))
                Next
                collection.AddRange(newChildren)
            End If
            Return collection
        End Get
    End Property

#End Region

#Region "IFileSource"

    Public ReadOnly Property Path() As String Implements IFileSource.Path
        Get
            Return mPath
        End Get
    End Property

    Public Overrides ReadOnly Property FullName As String Implements IFileSource.FullName
        Get
            Return Files.JoinNameAndPath(mPath, mName)
        End Get
    End Property

    ''' <summary>
    ''' Private explicit implementations pass the interface members on to the base class and leave
    ''' the public members unchanged.
    ''' </summary>
    Private ReadOnly Property _Timestamp() As Date Implements IFileSource.Timestamp
        Get
            Return MyBase.Timestamp
        End Get
    End Property

    Private ReadOnly Property _Owner() As Integer Implements IFileSource.Owner
        Get
            Return MyBase.Owner
        End Get
    End Property

    Private ReadOnly Property _Parent() As SourceBase Implements IFileSource.Parent
        Get
            Return MyBase.Parent
        End Get
    End Property

#End Region

#Region "CustomSource"

    ''' <summary>
    ''' Reads the data once and maps each outcome to a status. Non-file sources throw
    ''' InvalidOperationException in GetData, giving NotApplicable. An empty array and Nothing both
    ''' give None.
    ''' </summary>
    Public Function GetDataStatus() As DataStatusEnum Implements IFileSource.GetDataStatus
        Try
            Dim data As Byte() = GetData()
            If data Is Nothing OrElse data.Length = 0 Then Return DataStatusEnum.None
            Return DataStatusEnum.HasData
        Catch ex As InvalidPasswordException
            Return DataStatusEnum.PasswordRequired
        Catch ex As InvalidOperationException
            Return DataStatusEnum.NotApplicable
        Catch ex As Exception
            Return DataStatusEnum.Error
        End Try
    End Function

    ''' <summary>
    ''' The first read is cached. Later calls return the same array until Revert or SetData
    ''' replaces it. Returns Nothing when no wrapper can be bound or the file is not there yet.
    ''' </summary>
    Public Overrides Function GetData() As Byte() Implements IFileSource.GetBytes
        ' Served from the cache when present, so a later read sees unsaved SetData bytes, not the
        ' stored file.
        If mType = SourceTypeEnum.File Then
            If mFileData IsNot Nothing Then
                Return mFileData
            ElseIf BindToFileWrapper(True) Then
                mFileData = mFileWrapper.ReadFileBytes()
                Return mFileData
            End If
        Else
            Throw New InvalidOperationException()
        End If
    End Function

    ''' <summary>
    ''' Nothing is written here; the bytes reach storage only on Commit, which checks mIsModified.
    ''' </summary>
    Public Overrides Sub SetData(ByVal data As Byte()) Implements IFileSource.SetBytes
        If mType = SourceTypeEnum.File Then
            mFileData = data
            mIsModified = True
            BroadcastModification()
        Else
            Throw New InvalidOperationException()
        End If
    End Sub

    ''' <summary>
    ''' The enum is mapped by GetEncoding, and the work is done by the base class's encoding-based
    ''' overloads.
    ''' </summary>
    Public Overrides Function GetData(ByVal encoding As TextEncodingEnum) As String Implements IFileSource.GetText
        Return GetData(GetEncoding(encoding))
    End Function

    Public Overrides Sub SetData(ByVal data As String, ByVal encoding As TextEncodingEnum) Implements IFileSource.SetText
        SetData(data, GetEncoding(encoding))
    End Sub

#End Region

#Region "Copy and Commit"

    ''' <summary>
    ''' Passing Me as caller marks this as the outermost call. Only that call opens batch updates on
    ''' ancestors; children committed by a parent receive the parent as caller.
    ''' </summary>
    Public Overrides Sub Commit(ByVal force As Boolean) Implements IFileSource.Commit
        Commit(force, Me)
    End Sub

    Protected Friend NotOverridable Overrides Sub Commit(ByVal force As Boolean, ByVal caller As SourceBase)
        Dim batches As New System.Collections.Stack

        'Open up the batch update pipeline from the root parent to this child.
        If caller Is Me Then
            ' Insert(0) puts the outermost ancestor first. Example: with parent P1 and grandparent
            ' P2, the list is [P2, P1]; pushing gives top P1, and then Me if it is a container.
            ' Popping ends Me, then P1, then P2, so a nested archive is saved before the archive
            ' that holds it.
            Dim parents As New ArrayList
            Dim ancestor As SourceBase = Me.Parent
            While ancestor IsNot Nothing
                If TypeOf ancestor Is FileSource AndAlso CType(ancestor, FileSource).BeginUpdate() Then
                    parents.Insert(0, ancestor)
                End If
                ancestor = ancestor.Parent
            End While
            For Each ancestor In parents
                batches.Push(ancestor)
            Next
        End If

        Try
            If mType = SourceTypeEnum.File Then
                ' A file that cannot be bound is skipped without error. A file that is not
                ' modified and not forced gets only CreateWorkingFile and no write.
                If BindToFileWrapper(True) Then
                    If mIsModified OrElse force Then
                        mFileWrapper.WriteFileBytes(GetData())
                        mIsModified = False
                    Else
                        mFileWrapper.CreateWorkingFile()
                    End If
                End If
            Else
                ' Pushed so that its EndUpdate runs in Finally, after every child has been
                ' committed.
                If BeginUpdate() Then
                    batches.Push(Me)
                End If
                ' MyBase.Children does not expand the children from the file system, so only
                ' children already loaded are committed. A failing child is skipped so the
                ' rest still commit; the first error is thrown after them, and the batches
                ' still unwind.
                Dim failure As Exception = Nothing
                For Each child As SourceBase In MyBase.Children
                    Try
                        child.Commit(force, Me)
                    Catch ex As Exception
                        If failure Is Nothing Then failure = ex
                    End Try
                Next
                If failure IsNot Nothing Then Throw failure
            End If
        Finally
            'Unwind the batch update pipeline.
            If batches IsNot Nothing Then
                While batches.Count > 0
                    CType(batches.Pop(), FileSource).EndUpdate()
                End While
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Order matters: Expand loads every byte and child while still bound to the old location. Then
    ''' the wrappers are dropped, the source takes the new name, and Commit(True) forces every file
    ''' to be written. Expanding after unbinding would bind to the new location, where nothing
    ''' exists yet.
    ''' </summary>
    Public Sub CommitAs(ByVal fullName As String) Implements IFileSource.CommitAs
        Expand()
        UnbindFromFileSystem()
        SplitFullName(fullName)
        Commit(True)
    End Sub

    ''' <summary>
    ''' Returns the nearest Archive ancestor that is a FileSource; folders in between are passed
    ''' over. Nothing when there is none.
    ''' </summary>
    Public Function GetContainingArchive() As FileSource
        Dim source As SourceBase = Parent
        While source IsNot Nothing
            If source.Type = SourceTypeEnum.Archive AndAlso TypeOf source Is FileSource Then
                Return CType(source, FileSource)
            End If
            source = source.Parent
        End While
    End Function

    ''' <summary>
    ''' With no parent and no name, the copy keeps this name under an empty path (see CopyTo).
    ''' </summary>
    Public Overrides Function Copy() As SourceBase Implements IFileSource.Copy
        Return CType(CopyTo(Nothing, Nothing), FileSource)
    End Function

    Public Function CopyAs(ByVal fullName As String) As FileSource
        Return CType(CopyTo(Nothing, fullName), FileSource)
    End Function

    ''' <summary>
    ''' Dropping the cache makes the next GetData read from the wrapper again. Listeners hear of it
    ''' only if unsaved changes were discarded.
    ''' </summary>
    Public Overrides Sub Revert() Implements IFileSource.Revert
        mFileData = Nothing

        If mIsModified Then
            mIsModified = False
            BroadcastModification()
        End If
    End Sub

    ''' <summary>
    ''' Accepts exactly one flag; a combined value such as Modification Or Progress throws. Only the
    ''' first progress group id is stored, and all progress broadcasts go to that group.
    ''' </summary>
    Public Overrides Function AddListener(ByVal listener As Util.Broadcasting.IBroadcastListener, ByVal type As Util.Broadcasting.BroadcastTypeFlags) As Integer Implements IFileSource.AddListener
        If type = BroadcastTypeFlags.Modification Then
            Return MyBase.AddListener(listener, type)
        ElseIf type = BroadcastTypeFlags.Progress Then
            Dim groupId As Integer = MyBase.AddListener(listener, type)
            If mProgressBroadcastGroupId < 0 Then
                mProgressBroadcastGroupId = groupId
            End If
            Return groupId
        Else
            Throw New NotSupportedException( _
                String.Format("Cannot add listeners of type '{0}'", type.ToString) _
            )
        End If
    End Function

    ''' <summary>
    ''' Shadows the base member, so calls through a FileSource variable or IFileSource reach this
    ''' member.
    ''' </summary>
    Public Overridable Shadows Sub RemoveListener(ByVal listener As Util.Broadcasting.IBroadcastListener, ByVal type As Util.Broadcasting.BroadcastTypeFlags) Implements IFileSource.RemoveListener
        MyBase.RemoveListener(listener, type)
    End Sub

    ''' <summary>The child file of that name (see the overload below).</summary>
    Public Function Open(ByVal name As String) As FileSource
        Return Open(name, SourceTypeEnum.File)
    End Function

    ''' <summary>
    ''' Returns the existing child of that name and type, or else adds a new unbound child. An
    ''' existing child with the same name but another type makes FindFileSource throw. An undefined
    ''' type matches any child, but creating a new child with it throws ArgumentException. Reading
    ''' Children may first load the children from the file system.
    ''' </summary>
    Public Function Open(ByVal name As String, ByVal type As SourceTypeEnum) As FileSource
        If mType = SourceTypeEnum.Archive OrElse mType = SourceTypeEnum.Folder Then
            Dim sources As SourceCollection = Me.Children
            Dim child As FileSource = FileSource.FindFileSource(sources, name, type)
            If child Is Nothing Then
                child = New FileSource(Me, name, type)
                sources.Add(child)
            End If
            Return child
        Else
            Throw New InvalidOperationException()
        End If
    End Function

    ''' <summary>
    ''' Copies the cached or freshly read bytes and marks this source modified; nothing is written
    ''' until Commit.
    ''' </summary>
    Public Sub CopyData(ByVal source As FileSource)
        SetData(source.GetData())
    End Sub

    Public Sub CopyData(ByVal source As SourceBase)
        SetData(source.GetData())
    End Sub

    ''' <summary>
    ''' Loads a disk file into the cache and marks the source modified; Commit is needed to store it
    ''' in this source's location.
    ''' </summary>
    Public Sub ImportFile(ByVal fullName As String) Implements IFileSource.ImportFile
        If mType = SourceTypeEnum.File Then
            Dim file As New Xceed.FileSystem.DiskFile(fullName)
            SetData(FileWrapper.ReadFileBytes(file))
        Else
            Throw New InvalidOperationException()
        End If
    End Sub

    ''' <summary>
    ''' Writes the current bytes to disk, including unsaved changes. This source's modified state
    ''' and cache are left as they are.
    ''' </summary>
    Public Sub ExportFile(ByVal fullName As String) Implements IFileSource.ExportFile
        If mType = SourceTypeEnum.File Then
            Dim file As New Xceed.FileSystem.DiskFile(fullName)
            FileWrapper.WriteFileBytes(file, GetData())
        Else
            Throw New InvalidOperationException()
        End If
    End Sub

    Public Overrides Sub Dispose() Implements IFileSource.Dispose
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' The copy is unbound and holds its data in memory. It is marked expanded, so its Children
    ''' never load from the file system at its new location, and modified, so Commit writes it.
    ''' Reading Me.Children here may expand this source first. The copy is added to the parent only
    ''' after its own children have been copied into it.
    ''' </summary>
    Protected Friend Overrides Function CopyTo(ByVal parent As SourceBase, ByVal nameAs As String) As SourceBase
        Dim source As FileSource
        If parent IsNot Nothing Then
            source = New FileSource(parent, Strings.AutoSelect(nameAs, Me.Name), Me.Type)
        Else
            If nameAs IsNot Nothing Then
                source = New FileSource(nameAs, Me.Type)
            Else
                source = New FileSource(String.Empty, Me.Name, Me.Type)
            End If
        End If

        If mType = SourceTypeEnum.File Then
            source.mFileData = Me.GetData()
        End If

        source.mHasExpandedChildren = True
        source.mIsModified = True

        For Each child As SourceBase In Children
            child.CopyTo(source, Nothing)
        Next

        If parent IsNot Nothing Then
            parent.Children.Add(source)
        End If

        Return source
    End Function

    ''' <summary>
    ''' Pulls every file's bytes and every child into memory, depth first, so the tree no longer
    ''' needs its current wrappers.
    ''' </summary>
    Protected Overridable Sub Expand()
        If mType = SourceTypeEnum.File Then
            GetData()
        End If

        For Each child As SourceBase In Children
            If TypeOf child Is FileSource Then
                CType(child, FileSource).Expand()
            End If
        Next
    End Sub

#End Region

#Region "IDisposable Members"

    ''' <summary>
    ''' Releases the wrappers of this source and its loaded children after the base class has
    ''' cleaned up.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
        UnbindFromFileSystem()
    End Sub

#End Region

#Region "Private Methods"


    Private Sub SplitFullName(ByVal fullName As String)
        Files.SplitNameAndPath(fullName, mPath, mName)
    End Sub

    Private Function BindToFileWrapper() As Boolean
        Return BindToFileWrapper(False)
    End Function

    ''' <summary>
    ''' Binding happens once per source. mType is passed ByRef, so a source created with no type
    ''' gets its type from the disk here. Stored password keys are copied to a new archive wrapper
    ''' only; files get them later through the key setters. With openArchive, an archive's zip is
    ''' opened on every call. The result is False while no item can be found.
    ''' </summary>
    Private Function BindToFileWrapper(ByVal openArchive As Boolean) As Boolean
        Dim item As Xceed.FileSystem.FileSystemItem
        If mFileWrapper Is Nothing Then
            item = GetFileSystemItem(Me.Parent, Me.FullName, mType)
            If item IsNot Nothing Then
                mFileWrapper = New FileWrapper(item, Me.Type)
                If mType = SourceTypeEnum.Archive AndAlso _
                    TypeOf mEncryptionKey Is PasswordKey Then

                    mFileWrapper.ZipEncryptionPassword = CType(mEncryptionKey, PasswordKey).Password
                End If

                If mType = SourceTypeEnum.Archive AndAlso _
                    TypeOf mDecryptionKey Is PasswordKey Then

                    mFileWrapper.ZipDecryptionPassword = CType(mDecryptionKey, PasswordKey).Password
                End If
            End If
        End If

        If openArchive AndAlso mType = SourceTypeEnum.Archive AndAlso _
            mFileWrapper IsNot Nothing Then

            Try
                mFileWrapper.OpenZipArchive(Me)
                Return True
            Catch ex As FileWrapper.ContainedZipPasswordException
                ' Translates the wrapper's password failure into the exception that GetDataStatus
                ' maps to PasswordRequired.
                Throw New InvalidPasswordException("The data could not be decrypted with the supplied password.")
            End Try

        ElseIf mFileWrapper IsNot Nothing Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Prepares an archive or folder for batch updates.
    ''' </summary>
    ''' <returns>Indicates that the update can proceed.</returns>
    Private Function BeginUpdate() As Boolean
        ' Returns True only for archives and folders that could be bound, so the caller runs
        ' EndUpdate only where there is a wrapper to end. Files return False.
        If Type = SourceTypeEnum.Archive OrElse Type = SourceTypeEnum.Folder Then
            If BindToFileWrapper(True) Then
                mFileWrapper.BeginBatchUpdate()
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs only for sources that BeginUpdate bound. Each child's wrapper is realized under its
    ''' name, and disk children take this source's full name as their path. Then every wrapper item
    ''' whose name matches no child is deleted. Example: with items a, b, c and children a and b, c
    ''' is deleted. The items are copied into a list first, so deleting does not change the listing
    ''' being walked.
    ''' </summary>
    Private Sub EndUpdate()
        If mFileWrapper IsNot Nothing AndAlso mFileWrapper.HasWorkingFolder Then
            If mFileWrapper.CreateWorkingFolder() Then
                mHasExpandedChildren = True
            End If

            Dim sources As SourceCollection = Me.Children
            For Each source As FileSource In sources
                If Not mFileWrapper.IsMemory Then
                    source.mPath = Me.FullName
                End If
                mFileWrapper.Realize(source.mFileWrapper, source.Name)
            Next

            Dim items As New ArrayList(mFileWrapper.GetFileSystemItems(False))
            For Each source As FileSource In sources
                Dim wrapperName As String = source.mFileWrapper.Name
                For Each item As Xceed.FileSystem.FileSystemItem In items
                    If item.Name = wrapperName Then
                        items.Remove(item)
                        Exit For
                    End If
                Next
            Next
            For Each item As Xceed.FileSystem.FileSystemItem In items
                item.Delete()
            Next
        End If

        ' Archives are written out as a whole; folders only close their batch.
        If mFileWrapper.IsArchive Then
            mFileWrapper.SaveZipArchive(Me)
        Else
            mFileWrapper.EndBatchUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Unbinds loaded children before disposing its own wrapper. MyBase.Children is used so that no
    ''' children are loaded just to be released.
    ''' </summary>
    Private Sub UnbindFromFileSystem()
        If mFileWrapper IsNot Nothing Then
            Dim sources As SourceCollection = MyBase.Children
            If sources IsNot Nothing AndAlso sources.Count > 0 Then
                For Each child As SourceBase In sources
                    If TypeOf child Is FileSource Then
                        CType(child, FileSource).UnbindFromFileSystem()
                    End If
                Next
            End If

            mFileWrapper.Dispose()
            mFileWrapper = Nothing
        End If
    End Sub

#Region "IBroadcastsProgress Implementation"

    ''' <summary>
    ''' Progress reported by the wrapper is forwarded with an empty message.
    ''' </summary>
    Private Sub ProgressionCallback(ByVal total As Long, ByVal processed As Long, ByVal percent As Decimal) Implements IBroadcastsProgress.ProgressionCallback
        UpdateProgress(ProgressStateEnum.Progressing, String.Empty, total, processed, percent)
    End Sub

    Private Function UpdateProgress(ByVal state As ProgressStateEnum) As Boolean Implements IBroadcastsProgress.UpdateProgress
        Return UpdateProgress(state, String.Empty, 0, 0, 0)
    End Function

    Private Function UpdateProgress(ByVal state As ProgressStateEnum, ByVal message As String) As Boolean Implements IBroadcastsProgress.UpdateProgress
        Return UpdateProgress(state, message, 0, 0, 0)
    End Function

    ''' <summary>
    ''' With no progress listener registered, nothing is broadcast and the result is False.
    ''' </summary>
    Private Function UpdateProgress(ByVal state As ProgressStateEnum, ByVal message As String, ByVal total As Long, ByVal processed As Long, ByVal percent As Decimal) As Boolean Implements IBroadcastsProgress.UpdateProgress
        If mProgressBroadcastGroupId >= 0 Then
            Return MyBase.BeginBroadcast(Me, New ProgressBroadcastArgs(state, message, total, processed, percent), mProgressBroadcastGroupId)
        End If
    End Function

#End Region

#End Region

End Class

#End Region
