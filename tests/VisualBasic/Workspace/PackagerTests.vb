Imports System.Text
Imports System.Threading
Imports Ionic.Zip
Imports WeldeMex.Aceit.Util.Broadcasting
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Workspace
Imports TriState = WeldeMex.Aceit.Util.TriState

Namespace WorkspaceSuite

    ' The packager opens and shares sources kept in files, folders and zip archives.
    Public Class PackagerTests
        Implements IDisposable

        ''' <summary>
        ''' A per-instance temporary folder. It is created in the constructor and deleted, with its
        ''' contents, in Dispose after each test.
        ''' </summary>
        Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "packager-tests-" & Guid.NewGuid().ToString("N"))
        Private ReadOnly mPackager As New Packager()

        Public Sub New()
            Directory.CreateDirectory(mFolder)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(mFolder, True)
        End Sub

        Private Function MakeZip(ByVal name As String, ByVal password As String) As String
            Dim zipPath As String = Path.Combine(mFolder, name)
            Using zip As New ZipFile()
                ' This entry is added before a password is set. The zip library encrypts only
                ' entries added after the password, so rates.xml stays plain even in a locked
                ' archive.
                zip.AddEntry("data/rates.xml", Encoding.UTF8.GetBytes("<rates year=""2024"" />"))
                If password IsNot Nothing Then
                    zip.Password = password
                    ' AES-256 applies to entries added from here on, so in a locked archive only
                    ' secret.txt is encrypted.
                    zip.Encryption = EncryptionAlgorithm.WinZipAes256
                End If
                zip.AddEntry("secret.txt", Encoding.UTF8.GetBytes("launch codes"))
                zip.Save(zipPath)
            End Using
            Return zipPath
        End Function

        Private Shared Function Child(ByVal source As SourceBase, ByVal name As String) As FileSource
            ' Looks up a direct child by name, passing zero as the type argument.
            Return FileSource.FindFileSource(source.Children, name, CType(0, SourceTypeEnum))
        End Function

        <Fact>
        Public Sub OpensAndSharesFilesInAFolderAndWritesNewOnes()
            File.WriteAllText(Path.Combine(mFolder, "notes.txt"), "first notes")
            Dim folder As FileSource = mPackager.Open(mFolder, SourceTypeEnum.Folder)
            ' Opening the same folder a second time must return the same shared source object.
            Assert.Same(folder, mPackager.Open(mFolder, SourceTypeEnum.Folder))

            Assert.Equal("first notes", Child(folder, "notes.txt").GetData(TextEncodingEnum.UTF8))
            Dim added As FileSource = folder.Open("added.txt", SourceTypeEnum.File)
            added.SetData("new file", TextEncodingEnum.UTF8)
            ' Committing the folder must write the new child file to disk.
            folder.Commit(False)
            Assert.Equal("new file", File.ReadAllText(Path.Combine(mFolder, "added.txt")))

            ' With no type given, opening an existing file's path produces a File source.
            Dim alone As FileSource = mPackager.Open(Path.Combine(mFolder, "notes.txt"))
            Assert.Equal(SourceTypeEnum.File, alone.Type)
            Assert.Equal("first notes", alone.GetData(TextEncodingEnum.UTF8))
        End Sub

        Private Class ProgressListener
            Implements IBroadcastListener
            Public ReadOnly Percents As New List(Of Decimal)
            Public Sub OnBroadcastReceived(ByVal sender As Object, ByVal e As BroadcastArgs) Implements IBroadcastListener.OnBroadcastReceived
                ' Broadcasts can arrive on another thread. Every read and write of Percents
                ' happens under this same lock.
                SyncLock Percents
                    Percents.Add(DirectCast(e, ProgressBroadcastArgs).Percent)
                End SyncLock
            End Sub
        End Class

        <Fact>
        Public Sub ReadsAndRewritesAFileInsideAnArchiveReportingProgress()
            Dim zipPath As String = MakeZip("library.zip", Nothing)
            Dim archive As FileSource = mPackager.Open(zipPath, SourceTypeEnum.Archive)
            Dim listener As New ProgressListener()
            ' The listener is registered before anything is read, so it receives the progress of
            ' the commit.
            archive.AddListener(listener, BroadcastTypeFlags.Progress)

            Dim rates As FileSource = Child(Child(archive, "data"), "rates.xml")
            Assert.Equal(TriState.True, rates.IsArchived)
            Assert.Equal("<rates year=""2024"" />", rates.GetData(TextEncodingEnum.UTF8))
            rates.SetData("<rates year=""2025"" />", TextEncodingEnum.UTF8)
            ' Committing the entry rewrites the archive file. The check below confirms the new
            ' text, and that secret.txt is still in the archive.
            rates.Commit(False)

            Using zip As ZipFile = ZipFile.Read(zipPath)
                Dim stream As New MemoryStream()
                zip("data/rates.xml").Extract(stream)
                Assert.Equal("<rates year=""2025"" />", Encoding.UTF8.GetString(stream.ToArray()))
                Assert.True(zip.ContainsEntry("secret.txt"))
            End Using
            ' Progress can arrive after Commit returns, so the test polls up to 50 × 100 ms, about
            ' 5 seconds, for a 100 percent report.
            For wait As Integer = 1 To 50
                SyncLock listener.Percents
                    If listener.Percents.Contains(100D) Then Exit For
                End SyncLock
                Thread.Sleep(100)
            Next
            SyncLock listener.Percents
                Assert.Contains(100D, listener.Percents)
            End SyncLock
        End Sub

        <Fact>
        Public Sub ReadsAPasswordProtectedArchiveOnlyWithItsPassword()
            Dim zipPath As String = MakeZip("locked.zip", "open sesame")
            Dim archive As FileSource = mPackager.Open(zipPath, SourceTypeEnum.Archive)
            Dim secret As FileSource = Child(archive, "secret.txt")
            Assert.Equal(TriState.True, secret.IsEncrypted)
            ' secret.txt was added after the password was set, so it is encrypted and cannot be
            ' read until a matching key is given.
            Assert.Equal(DataStatusEnum.PasswordRequired, secret.GetDataStatus())

            archive.DecryptionKey = New PasswordKey("user", Date.Now, "wrong guess")
            ' A wrong password must leave the entry still needing a password, with no error
            ' raised.
            Assert.Equal(DataStatusEnum.PasswordRequired, secret.GetDataStatus())

            archive.DecryptionKey = New PasswordKey("user", Date.Now, "open sesame")
            Assert.Equal("launch codes", secret.GetData(TextEncodingEnum.UTF8))
        End Sub

        <Fact>
        Public Sub TakesAPasswordBeforeAnythingIsRead()
            Dim zipPath As String = MakeZip("vault.zip", "open sesame")
            Dim archive As FileSource = mPackager.Open(zipPath, SourceTypeEnum.Archive)
            ' Here the key is set before any child is looked up or read.
            archive.DecryptionKey = New PasswordKey("user", Date.Now, "open sesame")
            Assert.Equal("launch codes", Child(archive, "secret.txt").GetData(TextEncodingEnum.UTF8))
        End Sub

        <Fact>
        Public Sub AFolderCommitFailsWhenAnArchiveInItCannotBeSavedWithoutItsPassword()
            MakeZip("locked.zip", "open sesame")
            Dim folder As FileSource = mPackager.Open(mFolder, SourceTypeEnum.Folder)
            ' The changed entry, rates.xml, is not encrypted itself, but saving the archive that
            ' holds it must still make the folder's commit throw.
            Child(Child(Child(folder, "locked.zip"), "data"), "rates.xml").SetData("<rates year=""2025"" />", TextEncodingEnum.UTF8)
            Assert.ThrowsAny(Of Exception)(Sub() folder.Commit(False))
        End Sub

        <Fact>
        Public Sub CreatesANewFile()
            Dim fullName As String = Path.Combine(mFolder, "estimate.txt")
            Dim created As FileSource = mPackager.Open(fullName)
            created.SetData("radar 125.5", TextEncodingEnum.UTF8)
            created.Commit(False)
            ' A separate packager reads the file, so the text must come from disk and not from the
            ' first packager's shared source.
            Assert.Equal("radar 125.5", New Packager().Open(fullName).GetData(TextEncodingEnum.UTF8))
        End Sub

        <Fact>
        Public Sub AFileHasNoChildren()
            File.WriteAllText(Path.Combine(mFolder, "notes.txt"), "notes")
            Assert.Empty(mPackager.Open(Path.Combine(mFolder, "notes.txt")).Children)
        End Sub

        <Fact>
        Public Sub AMissingFileIsEmptyAndAFolderHasNoDataOfItsOwn()
            Dim missing As FileSource = mPackager.Open(Path.Combine(mFolder, "missing.txt"))
            ' A path with no file behind it reports UseDefault for IsArchived and has no data. A
            ' folder reports NotApplicable instead.
            Assert.Equal(TriState.UseDefault, missing.IsArchived)
            Assert.Equal(DataStatusEnum.None, missing.GetDataStatus())
            Assert.Equal(DataStatusEnum.NotApplicable, mPackager.Open(mFolder, SourceTypeEnum.Folder).GetDataStatus())
        End Sub

        <Fact>
        Public Sub ASourceAndAListenerToItMayBeDisposedTwice()
            Dim folder As FileSource = mPackager.Open(mFolder, SourceTypeEnum.Folder)
            ' The handler does nothing, because the test checks only that disposing twice raises
            ' no error.
            Dim listener As New SourceListener(folder, BroadcastTypeFlags.SourceModified, Sub(sender, e) Return)
            listener.Dispose()
            listener.Dispose()
            folder.Dispose()
            folder.Dispose()
        End Sub

        <Fact>
        Public Sub AClientHearsThePackagersHeartbeatWhileTheLedBlinks()
            Using form As New System.Windows.Forms.Form()
                Dim beating As New Packager(New WeldeMex.Aceit.Util.Forms.Led(form, WeldeMex.Aceit.Util.Forms.LedColorEnum.Green, False), False, True)
                Dim client As New Heartbeat("estimator")
                ' The first client registered gets index 0.
                Assert.Equal(0, beating.RegisterHeartbeat(client))
                ' Waiting 1200 ms gives the packager time to beat, after which the client's
                ' LastBeat must no longer be Date.MinValue.
                Thread.Sleep(1200)
                Assert.NotEqual(Date.MinValue, client.LastBeat)
                beating.Stop()
            End Using
        End Sub

    End Class

End Namespace
