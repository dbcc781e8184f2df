Imports System.IO
Imports System.Runtime.InteropServices

<Guid("DE815BC8-5BB6-4C21-A91B-9E9597677888"), ComVisible(True)> _
Public Class AcesFile
    Implements IAcesFile

    Public Shared ReadOnly Property TempFilePrefix() As String
        Get
            Return "_aces7.4_"
        End Get
    End Property

    Public Shared Function IsACESFile(ByVal fileName As String) As Boolean
        Dim result As Boolean = False
        Try
            If File.Exists(fileName) Then
                Dim str As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                ' A file must be strictly longer than the 8-byte trailer, whose ASCII bytes are
                ' compared at the very end of the file. Any exception reports False.
                If str.Length > PacketTag.CLOSE_TAG_INDICATOR.Length Then
                    str.Position = str.Length - PacketTag.CLOSE_TAG_INDICATOR.Length
                    Dim bytes(PacketTag.CLOSE_TAG_INDICATOR.Length - 1) As Byte
                    str.Read(bytes, 0, PacketTag.CLOSE_TAG_INDICATOR.Length)
                    Dim packettagid As String = System.Text.Encoding.ASCII.GetString(bytes)
                    If packettagid = PacketTag.CLOSE_TAG_INDICATOR Then
                        result = True
                    End If
                End If
                str.Close()
            End If
        Catch e As Exception
            result = False
        End Try
        Return result
    End Function
    Public Shared Function HasContentToRecover(ByVal AceFileName As String) As Boolean
        If Not File.Exists(AceFileName) Then
            Return False
        End If
        If Not IsACESFile(AceFileName) Then
            Return False
        End If
        Dim IsTempFolder As Boolean = False
        Dim dirName As String = Path.GetDirectoryName(AceFileName)
        ' Only a container sitting directly in a folder whose name starts with TempFilePrefix
        ' counts, as the working copy made by Open does.
        If Path.GetFileName(dirName).StartsWith(TempFilePrefix) Then
            IsTempFolder = True
        End If
        If Not IsTempFolder Then
            Return False
        End If
        Dim timeCompare As DateTime = File.GetLastWriteTime(AceFileName)
        Dim FileToCheck As String = Path.Combine(dirName, MODIFIED_FOLDER_NAME)
        FileToCheck = Path.Combine(FileToCheck, CATALOG_FILE_NAME)
        ' Recovery is offered only when the catalog in Modified was written after the container
        ' itself, which SetData and ModifyProtection cause by saving the catalog there.
        If File.Exists(FileToCheck) AndAlso File.GetLastWriteTime(FileToCheck) > timeCompare Then
            Return True
        End If
        Return False
    End Function
    Public Shared Function DeleteDirectory(ByVal folderPath As String) As Boolean
        Try
            If Directory.Exists(folderPath) Then
                Dim folder As New DirectoryInfo(folderPath)
                ' Only files directly in the folder have their attributes cleared. A failure
                ' reports False and does not throw.
                For Each file As FileInfo In folder.GetFiles()
                    file.Attributes = FileAttributes.Normal ' if we miss this, the Delete call just below doesn't delete anything
                Next
                Directory.Delete(folderPath, True)
            End If
        Catch e As Exception
            Return False
        End Try

        Return True
    End Function

#Region "Custom Events"
    Public Event FileNameChanged(sender As Object, e As FileNameChangeEventArgs)
    Public Class FileNameChangeEventArgs
        Inherits EventArgs
        Private mOriginalFileName As String
        Private mNewFileName As String
        Public Sub New(originalFileName As String, newFileName As String)
            mOriginalFileName = originalFileName
            mNewFileName = newFileName
        End Sub
        Public ReadOnly Property OriginalFileName() As String
            Get
                Return mOriginalFileName
            End Get
        End Property
        Public ReadOnly Property NewFileName() As String
            Get
                Return mNewFileName
            End Get
        End Property
    End Class
#End Region

    ' [1] public access
    Friend Sub New(ByVal owner As AcesLibrary, ByVal pathName As String, ByVal password As String)
        ' Set ownerID so that we can get callbacks
        mOwner = owner
        mOriginalFilePath = pathName
        mPassword = password
    End Sub
    ' [1] New
    Public Overridable ReadOnly Property FileList() As String() Implements IAcesFile.FileList
        Get
            Return mCatalog.GetListOfFiles.ToArray
        End Get
    End Property

    Public Property ProtectionLevel() As ProtectionLevelEnum Implements IAcesFile.ProtectionLevel
        Get
            Return mCatalog.ProtectionLevel
        End Get
        Set(ByVal pValue As ProtectionLevelEnum)
            ' This setter does not touch stored packets. ModifyProtection re-encodes them before
            ' it sets the level.
            mCatalog.ProtectionLevel = pValue
        End Set
    End Property

    Public ReadOnly Property SourceFilePath() As String Implements IAcesFile.SourceFilePath
        Get
            Return (mOriginalFilePath)
        End Get
    End Property

    Public ReadOnly Property TempFileFolder() As String Implements IAcesFile.TempFileFolder
        Get
            Return (mTempFolder)
        End Get
    End Property

    Public Property Password() As String Implements IAcesFile.Password
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            ' Assigning a new password does not re-encode stored packets, and OnPasswordChanged
            ' does nothing. ModifyProtection is the path that re-encodes.
            If mPassword <> value Then
                OnPasswordChanged(mPassword, value)
                mPassword = value
            End If
        End Set
    End Property

    Public ReadOnly Property IsEncrypted() As Boolean Implements IAcesFile.IsEncrypted
        Get
            Return (mCatalog.ProtectionLevel <> ProtectionLevelEnum.None)
        End Get
    End Property

    ' [-] other public
#Region " private zone "
    Private mOwner As AcesLibrary
    Private mOriginalFilePath As String
    Private mWorkingFilePath As String
    Private mPassword As String
    Private mTempFolder As String ' root directory to work with files
    Private mPacketOffset As Long

    Private mLockFile As FileStream = Nothing

    Private mSummary As New FileSummary
    Private mCatalog As New Catalog

    Private Const MODIFIED_FOLDER_NAME As String = "Modified"
    Private Const AUTOSAVE_FOLDER_NAME As String = "AutoSaved"
    Private Const INTERNAL_PASSWORD As String = "InternalPassword"
    Private Const CATALOG_FILE_NAME As String = "AceFile.Catalog"
    Private Const SUMMARY_FILE_NAME As String = "AceFile.Summary"
    Public Const LOCK_FILE_NAME As String = "_lockfile"

#End Region
    ' [+] private
#Region " internal usage "
    ''' <summary>
    ''' A path that does not exist yet is accepted and gives an empty catalog, which makes this the
    ''' route for creating a new container.
    ''' </summary>
    Friend Function Open() As Boolean
        ' make sure if file is an aces file. open only if not an aces file. //
        If File.Exists(Me.mOriginalFilePath) AndAlso Not IsACESFile(mOriginalFilePath) Then
            Return False
        End If
        ' do init stuff... set up temp folder locations, etc //
        mTempFolder = InitializeTempFolders()
        ' The lock file is opened with FileShare.None and held until Close, so no other handle can
        ' open it while this session is live.
        OpenLockFile()
        ' set up working file location //
        mWorkingFilePath = Path.Combine(mTempFolder, IO.Path.GetFileName(mOriginalFilePath))
        ' verify if file exists before doing any copying //
        If File.Exists(mOriginalFilePath) Then
            ' get file and place it in the temp location specified by working path //
            File.Copy(mOriginalFilePath, mWorkingFilePath)
            Dim fileStream As FileStream = Nothing
            Try
                fileStream = New FileStream(mWorkingFilePath, FileMode.Open, FileAccess.Read)
                Dim checkSumCheck As Boolean = False
                ' read summary //
                mSummary = Me.ReadSummary(fileStream)
                If Not mSummary Is Nothing Then
                    ' read catalog //
                    mCatalog = Me.ReadCatalog(fileStream)
                    ' Packet StartIndex values are relative to the stream position right after the
                    ' catalog.
                    If Not mCatalog Is Nothing Then
                        ' mark the location for packets //
                        mPacketOffset = fileStream.Position
                        ' verify checksum //
                        checkSumCheck = CheckSumFile(mWorkingFilePath)
                    End If
                End If
                fileStream.Close()
                ' A checksum failure closes the session, which also deletes the temp folder just
                ' created.
                If Not checkSumCheck Then
                    ' close the file.. since checksum verification failed //
                    Me.Close()
                    Return False
                End If
            Catch ex As Exception
                If Not fileStream Is Nothing Then
                    fileStream.Close()
                End If
                Me.Close()
                Return False
            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' Pass keepTempFiles to leave the temp folder, its working copy and Modified data on disk for
    ''' Recover.
    ''' </summary>
    Friend Function Close(Optional ByVal keepTempFiles As Boolean = False) As Boolean
        If Not mLockFile Is Nothing Then
            mLockFile.Close()
        End If
        If Not keepTempFiles Then
            ' close operations // delete temp folder among other things //
            DeleteTempFolders()
        End If

        mCatalog = New Catalog
        mSummary = New FileSummary
        mWorkingFilePath = String.Empty
        mPassword = String.Empty
        mOriginalFilePath = String.Empty
        Return True
    End Function
    Friend Function Recover() As Boolean
        ' set up temp folder locations, etc //
        mTempFolder = Path.GetDirectoryName(mOriginalFilePath)
        ' read catalog from the actual file in order to know which files must be actually replaced from those in modified\ folder
        Dim orginalCatalog As Catalog = Nothing
        ' Recover is run on the working copy left in a temp folder, so that folder becomes
        ' mTempFolder again and its Modified and AutoSaved contents are reused.
        Dim fileStream As New FileStream(mOriginalFilePath, FileMode.Open, FileAccess.Read)
        mSummary = Me.ReadSummary(fileStream)
        ' The container's catalog is read with recovering True so its stored statuses are kept for
        ' comparison, not reset.
        If Not mSummary Is Nothing Then
            ' read catalog //
            orginalCatalog = Me.ReadCatalog(fileStream, True)
            ' mark the location for packets //
            mPacketOffset = fileStream.Position
        End If
        fileStream.Close()
        If orginalCatalog Is Nothing Then
            Return False
        End If
        ' read catalog if there is one, it might have last updated data //
        If File.Exists(GetModifiedFilePath(CATALOG_FILE_NAME)) Then
            ' A catalog in Modified is newer than the container's, so it becomes the working
            ' catalog. Without one, the container's catalog is used as it is.
            mCatalog = Me.ReadCatalog(GetModifiedFilePath(CATALOG_FILE_NAME), True)
        Else
            ' no further catalog updates needed //
            mCatalog = orginalCatalog
            mWorkingFilePath = mOriginalFilePath
            Me.OpenLockFile()
            Return True
        End If
        mWorkingFilePath = mOriginalFilePath
        ' update this new catalog with last updates, if available //
        ' first, always try the autosaves
        For Each catalogentry As CatalogEntry In mCatalog.PacketList
            If catalogentry.Status = FileStatusEnum.NewFile OrElse _
                catalogentry.Status = FileStatusEnum.Modified Then
                Dim modifiedPath As String = GetModifiedFilePath(catalogentry.FileName)
                Dim autosavedPath As String = GetAutoSaveFilePath(catalogentry.FileName)

                Dim modifiedExists As Boolean = File.Exists(modifiedPath)
                ' An autosave replaces the modified file only when no modified file exists or the
                ' autosave is newer. The size is then taken from the moved file.
                If File.Exists(autosavedPath) Then
                    ' File getting recovered was unsaved, use autosave if newer than original modified file
                    If Not modifiedExists OrElse (modifiedExists AndAlso File.GetLastWriteTime(autosavedPath) > File.GetLastWriteTime(modifiedPath)) Then
                        If modifiedExists Then
                            File.Delete(modifiedPath)
                        End If
                        File.Move(autosavedPath, modifiedPath)
                        ' [get size] //
                        Dim modifiedInfo As New IO.FileInfo(modifiedPath)
                        catalogentry.Size = modifiedInfo.Length
                    End If
                ElseIf Not modifiedExists Then
                    ' Modified file missing. Determine if Deleted or Original
                    Dim origEntry As CatalogEntry = orginalCatalog.GetEntry(catalogentry.FileName)
                    ' [set status] //
                    If origEntry Is Nothing Then
                        ' An entry with neither a modified nor an autosaved file becomes Deleted
                        ' if it was never in the container. Otherwise it falls back to the packet
                        ' stored there.
                        catalogentry.Status = FileStatusEnum.Deleted
                    Else
                        catalogentry.Status = FileStatusEnum.Original
                        catalogentry.Size = origEntry.Size
                    End If
                End If
                catalogentry.HasModified = File.Exists(modifiedPath)
            End If
        Next

        mWorkingFilePath = mOriginalFilePath
        Me.OpenLockFile()
        Return True
    End Function
#End Region

#Region " API usage "
    Public Function Save() As Boolean Implements IAcesFile.Save
        Return SaveAs(mOriginalFilePath)
    End Function
    Public Function SaveAs(ByVal saveAsPath As String, Optional ByVal isAutoSave As Boolean = False) As Boolean Implements IAcesFile.SaveAs
        If saveAsPath = String.Empty Then
            Return False
        End If
        Dim pathName As String = Path.GetDirectoryName(saveAsPath)
        If Not Directory.Exists(pathName) Then
            Return False
        End If
        ' The container is built as "_" plus the working name inside the temp folder and only
        ' copied over the target once it is complete, so a failed save leaves the target file
        ' untouched.
        Dim saveName As String = Path.Combine(Path.GetDirectoryName(mWorkingFilePath), "_" & IO.Path.GetFileName(mWorkingFilePath))
        If Me.ValidatedSave(saveName, isAutoSave) Then
            File.Copy(saveName, saveAsPath, True)
            ' FileNameChanged is raised before mOriginalFilePath changes, so a handler still sees
            ' the old path in SourceFilePath.
            If saveAsPath <> mOriginalFilePath Then
                RaiseEvent FileNameChanged(Me, New FileNameChangeEventArgs(mOriginalFilePath, saveAsPath))
                mOriginalFilePath = saveAsPath
            End If
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The KEEP file makes DeleteTempFolders skip deletion, so the session's Modified and AutoSaved
    ''' data survive Close.
    ''' </summary>
    Public Sub CreateKeepFlag(ByVal reason As String) Implements IAcesFile.CreateKeepFlag
        Dim flagFileName As String = Path.Combine(mTempFolder, "KEEP")
        Dim writer As New StreamWriter(flagFileName)
        writer.Write(reason)
        writer.Close()
    End Sub
    Public Function GetFileListByType(ByVal fileType As FileCategoryEnum) As String() Implements IAcesFile.GetFileListByType
        Return mCatalog.GetFileListByCategory(fileType).ToArray
    End Function
    Public Function AddFile(ByVal fileName As String, Optional ByVal fileType As FileCategoryEnum = FileCategoryEnum.AttachedFiles) As Boolean Implements IAcesFile.AddFile
        If Not File.Exists(fileName) Then
            Return False
        End If
        Try
            Dim bytes() As Byte = File.ReadAllBytes(fileName)
            ' Only the file name is kept, so adding a file whose name is already in the catalog
            ' updates that entry.
            Dim onlyName As String = Path.GetFileName(fileName)
            Return SetData(onlyName, bytes, fileType)
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function DeleteFile(ByVal fileName As String) As Boolean Implements IAcesFile.DeleteFile
        Dim entry As CatalogEntry = mCatalog.GetEntry(fileName)
        If Not entry Is Nothing Then
            ' Only the status changes here. The entry is removed from the catalog at the next
            ' save.
            entry.Status = FileStatusEnum.Deleted
            Return True
        End If
        Return False
    End Function
    Public Function RenameFile(ByVal origFileName As String, ByVal newFileName As String) As Boolean Implements IAcesFile.RenameFile
        ' The new name must be unused by any entry, including one marked Deleted.
        If mCatalog.GetEntry(newFileName) Is Nothing Then
            Dim oldEntry As CatalogEntry = mCatalog.GetEntry(origFileName)
            If Not oldEntry Is Nothing AndAlso oldEntry.Status <> FileStatusEnum.Deleted Then
                ' rename old entry or add copy and delete it //
                If oldEntry.Status = FileStatusEnum.Original Then
                    ' [create new entry to work with] // create new entry with current context info of the file and delete it from catalog...
                    ' later when there is a save, this will be considered as a new file... //
                    Dim newEntry As New CatalogEntry(oldEntry.FileCategory)
                    newEntry.FileName = newFileName
                    newEntry.CatalogID = oldEntry.CatalogID
                    newEntry.Size = oldEntry.Size
                    newEntry.Status = FileStatusEnum.NewFile
                    newEntry.HasModified = True
                    ' [get associated entry raw bytes and store it in modified folder] //
                    Dim SourceStream As New FileStream(mWorkingFilePath, FileMode.Open, FileAccess.Read)
                    ' A packet stored in the container is copied byte for byte, still encoded,
                    ' into Modified under the new name. The old entry is then marked Deleted so
                    ' the next save drops it.
                    If SourceStream Is Nothing OrElse SourceStream.Length < Me.mPacketOffset + oldEntry.StartIndex + oldEntry.Size Then
                        If Not SourceStream Is Nothing Then
                            SourceStream.Close()
                        End If
                        Return False
                    End If
                    SourceStream.Position = mPacketOffset + oldEntry.StartIndex
                    ' CreateNew throws if a modified file with the new name is already present.
                    Dim DestinationStream As FileStream = Nothing
                    Try
                        DestinationStream = New FileStream(GetModifiedFilePath(newFileName), FileMode.CreateNew)
                    Catch
                        SourceStream.Close()
                        Throw
                    End Try
                    ' [copy data from original stream to new stream] //
                    For ByteCopy As Long = 1 To oldEntry.Size
                        DestinationStream.WriteByte(SourceStream.ReadByte())
                    Next
                    SourceStream.Close()
                    DestinationStream.Close()
                    ' [update original entry (mark as deleted, cause next save to treat as original to rename.)] //
                    mCatalog.AddEntry(newEntry)
                    oldEntry.Status = FileStatusEnum.Deleted
                Else
                    ' [rename file if it exists in modified folder] //
                    If File.Exists(GetModifiedFilePath(oldEntry.FileName)) Then
                        ' Entries already in Modified have their file renamed in place. No copy is
                        ' made.
                        My.Computer.FileSystem.RenameFile(GetModifiedFilePath(oldEntry.FileName), newFileName)
                    End If
                    oldEntry.FileName = newFileName
                End If
                Return True
            End If
        End If
        Return False
    End Function
    Public Function GetData(ByVal fileName As String) As Byte() Implements IAcesFile.GetData
        Dim entry As CatalogEntry = mCatalog.GetEntry(fileName)
        If entry Is Nothing Then
            Return Nothing
        End If
        ' The password is resolved before the status check, so a user password level with no
        ' password throws even for a deleted entry.
        Dim pass As String = Me.GetPasswordToUse
        If entry.Status <> FileStatusEnum.Deleted Then
            Dim bytes() As Byte = Me.GetDataBytes(entry)
            If Not bytes Is Nothing Then
                Dim packet As New Packet
                Return packet.ExtractData(bytes, pass)
            End If
        End If
        Return Nothing
    End Function
    Public Function SetData(ByVal fileName As String, ByVal bytes() As Byte, ByVal fileCategory As FileCategoryEnum, Optional ByVal isAutoSave As Boolean = False) As Boolean Implements IAcesFile.SetData
        Dim entry As CatalogEntry = mCatalog.GetEntry(fileName)
        Dim packet As Packet = Nothing
        ' A Deleted entry of the same name is reused as a new file and gets a fresh packet in
        ' place of its old contents.
        If entry Is Nothing OrElse entry.Status = FileStatusEnum.Deleted Then
            If entry Is Nothing Then
                entry = New CatalogEntry(fileCategory)
                mCatalog.AddEntry(entry)
            End If
            entry.FileName = fileName
            entry.CatalogID = mCatalog.ID
            entry.Status = FileStatusEnum.NewFile
            packet = New Packet(entry.CatalogID)
            If mCatalog.ProtectionLevel <> ProtectionLevelEnum.None Then
                ' If file is to be protected, set encryption //
                packet.Tag.EncryptionScheme = EncryptionSchemeEnum.RIJNDAEL
            End If
        ElseIf File.Exists(GetModifiedFilePath(entry.FileName)) Then
            ' [first see if the modified file exists // if so get packet from modified file source // ]
            Dim fStr As New FileStream(GetModifiedFilePath(entry.FileName), FileMode.Open, FileAccess.Read)
            ' The existing packet is taken from Modified, then AutoSaved, then the working file,
            ' in that order, so the newest stored version supplies the packet settings.
            packet = New Packet(fStr)
            fStr.Close()
        ElseIf File.Exists(GetAutoSaveFilePath(entry.FileName)) Then
            Dim fStr As New FileStream(GetAutoSaveFilePath(entry.FileName), FileMode.Open, FileAccess.Read)
            packet = New Packet(fStr)
            fStr.Close()
        ElseIf mWorkingFilePath <> String.Empty AndAlso File.Exists(mWorkingFilePath) Then
            Dim fStr As New FileStream(mWorkingFilePath, FileMode.Open, FileAccess.Read)
            fStr.Position = Me.mPacketOffset + entry.StartIndex
            packet = New Packet(fStr)
            fStr.Close()
        Else
            Return False ' incompatible catalog! //
        End If
        If packet Is Nothing Then
            Return False
        End If
        Dim destPath As String = Me.GetFilePath(fileName, isAutoSave)
        Dim readCount As Long = packet.SetData(bytes, GetPasswordToUse(), destPath)
        If Not readCount = -1 Then
            ' An autosave leaves Size and HasModified alone, so a later real save still uses the
            ' modified file. IsLastAutoSave records that AutoSaved holds the newest bytes.
            If Not isAutoSave Then
                entry.HasModified = True
                entry.Size = readCount
            End If
            entry.IsLastAutoSave = isAutoSave
            ' always do this.. to maintain consistency //
            If entry.Status = FileStatusEnum.Original Then
                entry.Status = FileStatusEnum.Modified
            End If
        Else
            Return False
        End If
        ' The catalog is written to Modified on every call that stores data, and its timestamp is what
        ' HasContentToRecover compares.
        mCatalog.SaveToDisk(Me.GetModifiedFilePath(CATALOG_FILE_NAME))
        Return True
    End Function
   
    Public Function ModifyProtection(ByVal newLevel As ProtectionLevelEnum _
        , ByVal newPassword As String) As ModifyProtectionStatusEnum Implements IAcesFile.ModifyProtection
        ' if protection level requested is already current level, don't do anything //
        If ProtectionLevel = newLevel AndAlso mPassword = newPassword Then
            Return ModifyProtectionStatusEnum.Success
        End If
        ' change password if type is user defined and new password is requested //
        If ProtectionLevel = newLevel AndAlso newLevel <> ProtectionLevelEnum.UserPassword Then
            ' The level is unchanged and is not UserPassword, so packets do not depend on
            ' mPassword and only the stored value changes.
            mPassword = newPassword
            Return ModifyProtectionStatusEnum.Success
        End If

        ' check cases that we don't handle here //
        Select Case newLevel
            Case ProtectionLevelEnum.None, ProtectionLevelEnum.UserPassword
                ' We do not handle reset encryption here //
            Case Else
                ' Switching between two levels that are neither None nor UserPassword only changes
                ' the level, because both use INTERNAL_PASSWORD and the packets need no
                ' re-encoding.
                If Not ProtectionLevel = ProtectionLevelEnum.None _
                    AndAlso Not ProtectionLevel = ProtectionLevelEnum.UserPassword Then
                    ' We do not handle change between internal passwords here. The new password should remain the same though. //
                    ProtectionLevel = newLevel
                    Return ModifyProtectionStatusEnum.Success
                End If
        End Select
        ' A user password level with an empty password is refused, because GetPasswordToUse would
        ' throw on every later read or write.
        If newLevel = ProtectionLevelEnum.UserPassword AndAlso newPassword = String.Empty Then
            Return ModifyProtectionStatusEnum.Failed
        End If

        ' We will try to do the change of protection //
        ' safe save in modified, to keep consistent state before saving from modified to temp files in recovery folder, moving from modified to save folder may cause inconsistencies
        ' (suppose you open a file with a strong protection and modify the protection level to encrypt, if save is done it cannot be done directly because of the change, so save occurs to
        ' the modified folder (no protection changes yet) and moving this files to the save directly is not an option, cause that is the place where is making the protection successfull
        '// with temp files copy method)
        Dim ModifiedDirectoryPath As String = IO.Path.Combine(Me.mTempFolder, Me.MODIFIED_FOLDER_NAME)
        ' Modified is copied to "Modified.saved" first, so a failed re-encoding can be rolled back
        ' file by file.
        Dim tempCopyDirectoryPath As String = ModifiedDirectoryPath & ".saved"
        If Not Directory.Exists(tempCopyDirectoryPath) Then
            System.IO.Directory.CreateDirectory(tempCopyDirectoryPath)
        End If
        If Not CopyDirectory(ModifiedDirectoryPath, tempCopyDirectoryPath) Then
            ' Cannot safe save before attempting modification. Nothing is done (it may still fail. (read from original, write to dest). This should save to a different place.
            DeleteDirectory(tempCopyDirectoryPath)
            Return ModifyProtectionStatusEnum.Failed
        End If

        Dim pass As Boolean = True
        Dim savedCatalog As New Catalog(mCatalog)
        For Each entry As CatalogEntry In mCatalog.PacketList
            ' first, get the bytes //
            Dim bytes() As Byte = GetDataBytes(entry)
            If bytes Is Nothing Then
                pass = False
                Exit For
            End If
            ' encrypt or resetencrypt //
            Dim newEncryption As EncryptionSchemeEnum = EncryptionSchemeEnum.NoEncryption
            If Not newLevel = ProtectionLevelEnum.None Then
                newEncryption = EncryptionSchemeEnum.RIJNDAEL
            End If
            Dim newPasswordUsed As String = String.Empty
            If newLevel = ProtectionLevelEnum.UserPassword Then
                newPasswordUsed = newPassword
            ElseIf newLevel <> ProtectionLevelEnum.None Then
                newPasswordUsed = INTERNAL_PASSWORD
            End If
            Dim packet As New Packet()
            ' The stored bytes are decoded with the current password and rewritten into Modified
            ' under the new scheme and password.
            Dim readCount As Long = packet.ResetData(bytes, GetPasswordToUse, newEncryption, newPasswordUsed, GetModifiedFilePath(entry.FileName))
            If readCount = -1 Then
                pass = False
                Exit For
            End If
            entry.HasModified = True
            entry.Size = readCount
            entry.IsLastAutoSave = False
            ' always do this.. to maintain consistency //
            If entry.Status = FileStatusEnum.Original Then
                entry.Status = FileStatusEnum.Modified
            End If
        Next
        ' check if change can be finished successfully or undo back files on modified, to the temp safe save method
        If pass Then
            ' Level and password change only after every packet has been re-encoded, because
            ' GetPasswordToUse must keep returning the old password to decode packets in the loop
            ' above.
            ProtectionLevel = newLevel
            mPassword = newPassword
            mCatalog.SaveToDisk(GetModifiedFilePath(CATALOG_FILE_NAME))
        Else
            ' problem copying one file.. restore back original state
            mCatalog = savedCatalog
            pass = Me.CopyDirectory(tempCopyDirectoryPath, ModifiedDirectoryPath)
            If pass Then
                Try
                    For Each modifiedFile As String In Directory.GetFiles(ModifiedDirectoryPath)
                        If Not File.Exists(Path.Combine(tempCopyDirectoryPath, Path.GetFileName(modifiedFile))) Then
                            File.Delete(modifiedFile)
                        End If
                    Next
                Catch ex As Exception
                    pass = False
                End Try
            End If
            ' If still not success, the Modified state is unknwon, just let everything like it is, on the other folder, the last safe state is present
            If Not pass Then
                ' If the rollback copy also fails, Modified is left as it is and the last
                ' consistent copy stays in "Modified.saved".
                Return ModifyProtectionStatusEnum.FailedWithPartialUpdate
            End If
            DeleteDirectory(tempCopyDirectoryPath)
            Return ModifyProtectionStatusEnum.Failed
        End If
        If pass Then
            ' delete safe save folder of modified files
            DeleteDirectory(tempCopyDirectoryPath)
        End If

        Return ModifyProtectionStatusEnum.Success
    End Function


#End Region
    ' [-] public
#Region " useful interface stuff "
    Protected Overridable Function InitializeTempFolders() As String
        Dim iden As Guid = Guid.NewGuid
        ' Each session gets its own folder, named TempFilePrefix plus a new GUID under the system
        ' temp path, which is the prefix the deletion guard and recovery check look for.
        Dim rootName As String = Path.Combine(Path.GetTempPath(), TempFilePrefix & iden.ToString)
        Dim rootDir As DirectoryInfo = Directory.CreateDirectory(rootName)
        Directory.CreateDirectory(IO.Path.Combine(rootDir.FullName, MODIFIED_FOLDER_NAME))
        Directory.CreateDirectory(IO.Path.Combine(rootDir.FullName, AUTOSAVE_FOLDER_NAME))
        Return rootDir.FullName
    End Function
    Protected Overridable Sub DeleteTempFolders()
        If mTempFolder <> String.Empty Then
            ' A folder whose path lacks TempFilePrefix is never deleted, so a bad mTempFolder
            ' cannot remove an unrelated directory.
            If Not mTempFolder.Contains(TempFilePrefix) Then
                Exit Sub ' just to verify //
            End If
            If Directory.Exists(mTempFolder) Then
                ' if Keep flag is set (file was not possible to save) dont delete folders to not lose modified information during the session //
                If Not File.Exists(Path.Combine(mTempFolder, "KEEP")) Then
                    DeleteDirectory(mTempFolder)
                    ' Deletion is tried a second time if the first attempt left the folder in
                    ' place.
                    If Directory.Exists(mTempFolder) Then
                        ' try again //
                        DeleteDirectory(mTempFolder)
                    End If
                    ' mTempFolder is cleared only when deletion was attempted. With a KEEP flag it
                    ' stays set.
                    mTempFolder = String.Empty
                End If
            End If
        End If
    End Sub
    Protected Overridable Function CheckSumFile(ByVal pathName As String) As Boolean
        Dim fStr As New FileStream(pathName, FileMode.Open, FileAccess.Read)
        Dim checkSumVerification As Boolean = False
        ' The last 136 bytes are read as the packet tag, so a file of 136 bytes or fewer never
        ' passes.
        If fStr.Length > 136 Then
            fStr.Position = fStr.Length - 136
            ' read the packet tag and set fstr position to the start of the packet //
            Dim packetTag As New PacketTag(fStr)
            If Not packetTag Is Nothing Then
                ' verify checksum //
                Dim checksum As New ChecksumFilter(CheckSumSchemeEnum.ThirtyTwoBitCRC)
                ' The checksum covers every byte before the trailing 136-byte tag, which matches
                ' what ValidatedSave hashes before it appends the tag.
                If packetTag.ContentChecksum = checksum.GetChecksum(fStr, 0, fStr.Length - 136) Then
                    checkSumVerification = True
                End If
            End If
        End If
        fStr.Close()
        Return checkSumVerification
    End Function
    ' [1] index file, used in initialization
    Private Function ReadSummary(ByVal stream As Stream) As FileSummary
        ' Bytes up to the first zero byte are the summary XML. They are staged in
        ' Modified\AceFile.Summary before being parsed.
        Dim c As Integer = stream.ReadByte
        Dim filePath As String = GetModifiedFilePath(SUMMARY_FILE_NAME)
        Dim fileStream As New FileStream(filePath, FileMode.Create)
        Do While c <> 0
            fileStream.WriteByte(c)
            c = stream.ReadByte
        Loop
        fileStream.Position = 0
        Dim summary As New FileSummary
        Dim success As Boolean = summary.ReadXML(fileStream)
        fileStream.Close()
        If success Then
            Return summary
        End If
        Return Nothing
    End Function
    ' [1] catalog for AceFile (index)
    Private Function ReadCatalog(ByVal filePath As String, ByVal recovering As Boolean) As Catalog
        ' read from a file //
        Dim cat As Catalog = Nothing
        Dim str As New FileStream(filePath, FileMode.Open, FileAccess.Read)
        If Not str Is Nothing Then
            cat = ReadCatalog(str, recovering)
            str.Close()
        End If
        Return cat
    End Function
    Private Function ReadCatalog(ByVal stream As Stream, Optional ByVal recovering As Boolean = False) As Catalog
        Dim cat As New Catalog
        ' A freshly opened catalog has its statuses reset. Only recovery keeps them.
        If cat.ReadXML(stream) Then
            If Not recovering Then
                ' if opening a catalog, the status must be reset //
                cat.ResetFileStatus()
            End If
            Return cat
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the stored packet bytes, still encoded. The modified file is used only when
    ''' HasModified is set.
    ''' </summary>
    Private Function GetDataBytes(ByVal entry As CatalogEntry) As Byte()
        If entry Is Nothing Then
            Return Nothing
        End If
        Dim bytes() As Byte = Nothing
        If entry.HasModified _
            AndAlso File.Exists(GetModifiedFilePath(entry.FileName)) Then
            ' [first see if the modified file exists // if so get packet from modified file source // ]
            Dim modifiedFileName As String = GetModifiedFilePath(entry.FileName)
            If File.Exists(modifiedFileName) Then
                bytes = File.ReadAllBytes(modifiedFileName)
            End If
        Else
            ' load bytes from the packet file at offset specified
            Dim fStr As New FileStream(mWorkingFilePath, FileMode.Open, FileAccess.Read)
            ' The packet occupies Size bytes at mPacketOffset plus StartIndex. For example, offset
            ' 500, StartIndex 1200 and Size 300 need a file of at least 2000 bytes.
            If fStr Is Nothing OrElse fStr.Length < Me.mPacketOffset + entry.StartIndex + entry.Size Then
                If Not fStr Is Nothing Then
                    fStr.Close()
                End If
                Return Nothing ' return nothing because of no access or no file 
            End If
            fStr.Position = Me.mPacketOffset + entry.StartIndex
            Dim fileBytes(entry.Size - 1) As Byte
            fStr.Read(fileBytes, 0, fileBytes.Length)
            fStr.Close()
            bytes = fileBytes
        End If
        Return bytes
    End Function
    Private Function WritePacket(ByVal stream As Stream, ByVal entry As CatalogEntry, ByVal isAutoSave As Boolean) As Boolean
        Dim startPosition As Long = stream.Position
        ' An autosave takes an entry's bytes from AutoSaved only if the last write to that entry
        ' was an autosave.
        If isAutoSave AndAlso entry.IsLastAutoSave Then
            Dim autosavedFileName As String = GetAutoSaveFilePath(entry.FileName)
            If File.Exists(autosavedFileName) Then
                Dim autosaveData() As Byte = File.ReadAllBytes(autosavedFileName)
                stream.Write(autosaveData, 0, autosaveData.Length)
            End If

        ElseIf entry.HasModified Then
            Dim modifiedFileName As String = GetModifiedFilePath(entry.FileName)
            If File.Exists(modifiedFileName) Then
                Dim modifiedData() As Byte = File.ReadAllBytes(modifiedFileName)
                stream.Write(modifiedData, 0, modifiedData.Length)
            End If
        ElseIf File.Exists(mWorkingFilePath) Then
            Dim str As New FileStream(mWorkingFilePath, FileMode.Open, FileAccess.Read)
            ' get the data from the working file //
            If Me.mPacketOffset + entry.StartIndex + entry.Size <= str.Length Then
                str.Position = mPacketOffset + entry.StartIndex
                For cnt As Long = 1 To entry.Size
                    stream.WriteByte(str.ReadByte())
                Next
            End If
            str.Close()
        End If
        ' Success means exactly Size bytes were written. A missing source writes nothing and fails
        ' unless Size is 0.
        Return (entry.Size = stream.Position - startPosition)
        ' don't check for checksum and other packet checks because it should already be valid //
    End Function
    Private Function GetFilePath(ByVal fileName As String, ByVal isAutoSave As Boolean) As String
        If isAutoSave Then
            Return GetAutoSaveFilePath(fileName)
        End If
        Return GetModifiedFilePath(fileName)
    End Function
    Private Function GetModifiedFilePath(ByVal fileName As String) As String
        Return CombineInFolder(Path.Combine(mTempFolder, MODIFIED_FOLDER_NAME), fileName)
    End Function
    Private Function GetAutoSaveFilePath(ByVal fileName As String) As String
        Return CombineInFolder(Path.Combine(mTempFolder, AUTOSAVE_FOLDER_NAME), fileName)
    End Function
    Private Shared Function CombineInFolder(ByVal folder As String, ByVal fileName As String) As String
        Dim combined As String = Path.Combine(folder, fileName)
        ' The trailing separator keeps a sibling such as "Modified2" from passing as inside
        ' "Modified", since only the prefix is compared.
        Dim basePath As String = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        ' Names that resolve outside the folder, such as "..\x", throw ArgumentException here, and
        ' GetData, SetData, RenameFile and the save path all pass through this check.
        If Not Path.GetFullPath(combined).StartsWith(basePath, StringComparison.OrdinalIgnoreCase) Then
            Throw New ArgumentException("File name must refer to a location inside the working folder.", "fileName")
        End If
        Return combined
    End Function
    ''' <summary>
    ''' Any level other than UserPassword uses INTERNAL_PASSWORD. UserPassword with an empty
    ''' password throws.
    ''' </summary>
    Private Function GetPasswordToUse() As String
        If mCatalog.ProtectionLevel = ProtectionLevelEnum.UserPassword Then
            If mPassword = String.Empty Then
                Throw New Exception("Password is needed to protect the session.")
            End If
            Return mPassword
        End If
        Return INTERNAL_PASSWORD
    End Function
    Private Sub OnPasswordChanged(ByVal oldValue As String, ByVal newValue As String)
        ' Doesn't make any sense to convert passwords. Just RESET the encryption
    End Sub
    Public Sub PrepareCatalogForSaving(ByVal updatedCatalog As Catalog, ByVal isAutoSave As Boolean)
        ' remove deleted items from the catalog //
        updatedCatalog.RemoveDeletedEntries(isAutoSave)
        ' update update information for the catalog about the file offset, sizes, etc //
        Dim offset As Long = 0
        For Each entry As CatalogEntry In updatedCatalog.PacketList
            ' On an autosave, an entry whose latest bytes are in AutoSaved takes its size from
            ' that file, so the offsets match what WritePacket will write.
            If isAutoSave AndAlso entry.IsLastAutoSave Then
                ' if there was unsaved changes from previous saves, find that size [calc size] //
                If File.Exists(GetAutoSaveFilePath(entry.FileName)) Then
                    Dim fInfo As New IO.FileInfo(GetAutoSaveFilePath(entry.FileName))
                    entry.Size = fInfo.Length
                End If
            ElseIf entry.Status = FileStatusEnum.Modified AndAlso Not entry.HasModified AndAlso Not isAutoSave Then
                entry.Status = FileStatusEnum.Original
            End If
            ' Packets are laid out back to back in catalog order, and StartIndex is relative to
            ' the packet area. For example, sizes 100, 250 and 40 give StartIndex 0, 100 and 350,
            ' and the area is 390 bytes.
            entry.StartIndex = offset
            offset += entry.Size
        Next
    End Sub
    Private Function ValidatedSave(ByVal tempFilePath As String, ByVal isAutoSave As Boolean) As Boolean
        ' update the file summary (such as last modified //
        mSummary.LastModified = DateTime.Now
        ' write summary to disk (first part of the file) //
        mSummary.WriteXML(tempFilePath)
        Dim writing As Boolean
        Dim destStream As New FileStream(tempFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        ' move to the end of the summary which is 0x00 terminated string //
        destStream.Position = destStream.Length ' because we are placing local summary first, make it last thing in file before initializing catalog var
        ' The single zero byte ends the summary. ReadSummary stops on it, and that leaves the
        ' stream at the start of the catalog.
        Dim byteBuffer() As Byte = Text.Encoding.ASCII.GetBytes(CChar(vbNullChar))
        destStream.Write(byteBuffer, 0, byteBuffer.Length) ' add null char
        Dim localCatalog As New Catalog(mCatalog)
        Me.PrepareCatalogForSaving(localCatalog, isAutoSave)
        writing = True
        writing = localCatalog.WriteXML(destStream) ' write catalog. the final offset will be discarded at this point.. because we only care about the next layering
        If writing Then
            Dim cnt As Integer = 0
            Try
                For Each entry As CatalogEntry In localCatalog.PacketList
                    If entry.Status = FileStatusEnum.Original Then
                        ' we should find this one on the original to copy it over.. if not there..
                        ' we probably have a problem and we should stop saving... we have corrupt data at that point (probably deleted modified file in modified directory 
                        ' to change and add it as modified to force save)
                        Dim origEntry As CatalogEntry = Me.mCatalog.GetEntry(entry.FileName)
                        ' An Original entry with no match in mCatalog cannot be copied from
                        ' anywhere, so the save stops rather than write a container that is
                        ' missing the packet.
                        If origEntry Is Nothing Then
                            writing = False ' cause save erroneus data.. file must have been deleted in temp folder but no reflection of that is in catalog, 
                            ' entries from original remain unchanged and new entries are not associated no actual file reference in modification folder (didn'tget saved)
                            ' [with deleted technique you can delete a file from the temp folder and change its the status to NewFile (or modified if is an original also
                            ' within the catalog and causing an corrupted file save] //
                        Else
                            ' Original packets are read from the working file through the mCatalog
                            ' entry of the same name, not through the entry whose StartIndex
                            ' PrepareCatalogForSaving has just rewritten for the new layout.
                            writing = Me.WritePacket(destStream, origEntry, isAutoSave) ' writes the original packet into the file
                        End If
                    Else
                        ' we know by this point that this should exist in modified or autosaved
                        writing = Me.WritePacket(destStream, entry, isAutoSave)
                    End If
                    If writing = False Then
                        Exit For
                    End If
                    cnt += 1
                Next
            Catch ex As Exception
                writing = False
            End Try
            ' Every catalog entry must have been written. A loop cut short by an exception leaves
            ' cnt lower and fails the save.
            If cnt <> localCatalog.PacketCount Then
                writing = False
            End If

        End If
        ' write end packet tag for check //
        If writing Then
            Dim packettag As New PacketTag(mCatalog.ID) ' utilize creation of new packettag base on data up to now.. //
            ' ContentSize is the length of everything before the tag, including summary, null
            ' byte, catalog and packets.
            packettag.ContentSize = destStream.Position ' will work //0
            ' The checksum must be taken before the tag is written, because CheckSumFile excludes
            ' the tag when it recomputes.
            packettag.ContentChecksum = New ChecksumFilter(CheckSumSchemeEnum.ThirtyTwoBitCRC).GetChecksum(destStream, 0, destStream.Length)
            packettag.Write(destStream)
        End If
        destStream.Close()

        Return writing
    End Function
    Private Sub OpenLockFile()
        mLockFile = IO.File.Open(System.IO.Path.Combine(mTempFolder, LOCK_FILE_NAME), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
    End Sub
    Private Function CopyDirectory(ByVal sourceFolder As String, ByVal destFolder As String) As Boolean
        If Not Directory.Exists(sourceFolder) OrElse _
            Not Directory.Exists(destFolder) Then
            Return False
        End If
        Try
            ' Only top-level files are copied, and existing ones are overwritten. Files in the
            ' destination that are not in the source remain.
            For Each fromFile In Directory.GetFiles(sourceFolder)
                Dim toFile As String = Path.Combine(destFolder, Path.GetFileName(fromFile))
                File.Copy(fromFile, toFile, True)
            Next
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

#End Region

End Class
