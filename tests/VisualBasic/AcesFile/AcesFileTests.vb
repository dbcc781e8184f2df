Imports System.Linq
Imports System.Text
Imports WeldeMex.Aceit.AcesFile

Namespace AcesFile

    ' An ACE session file: made, filled, protected, saved, reopened and recovered through AcesLibrary.
    Public Class AcesFileTests
        Implements IDisposable

        ''' <summary>
        ''' The GUID gives each test class instance its own folder. xUnit makes a new instance for
        ''' every test, so tests never share files.
        ''' </summary>
        Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "acesfile-tests-" & Guid.NewGuid().ToString("N"))
        Private ReadOnly mLibrary As New AcesLibrary()

        Public Sub New()
            Directory.CreateDirectory(mFolder)
        End Sub

        ' Each test closes its sessions, which removes their temporary folders. (RemoveTempFolders
        ' would remove every session folder on the machine, also those of tests running elsewhere.)
        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(mFolder, True)
        End Sub

        ''' <summary>
        ''' Runs one session through add, attach, add, rename and delete, so the saved file should
        ''' hold only model.xml and readme.txt. An empty password leaves protection unchanged. The
        ''' session is closed before the path is returned.
        ''' </summary>
        Private Function MakeSession(ByVal fileName As String, ByVal password As String) As String
            Dim sessionPath As String = Path.Combine(mFolder, fileName)
            Dim session = mLibrary.Open(sessionPath, "")
            Assert.True(session.SetData("model.xml", Encoding.UTF8.GetBytes("<model>first</model>"), FileCategoryEnum.SessionFiles))
            ' The attached copy is stored under its file name, notes.txt, which is the name the
            ' rename below refers to.
            Dim attached As String = Path.Combine(mFolder, "notes.txt")
            File.WriteAllText(attached, "attached notes")
            Assert.True(session.AddFile(attached))
            Assert.True(session.SetData("scratch.bin", New Byte() {1, 2, 3}, FileCategoryEnum.Results))
            Assert.True(session.RenameFile("notes.txt", "readme.txt"))
            ' scratch.bin is added and then deleted, so a deleted entry must not reach the saved
            ' file; the tests expect just two names.
            Assert.True(session.DeleteFile("scratch.bin"))
            If password <> "" Then
                Assert.Equal(ModifyProtectionStatusEnum.Success, session.ModifyProtection(ProtectionLevelEnum.UserPassword, password))
            End If
            Assert.True(session.Save())
            mLibrary.Close(sessionPath)
            Return sessionPath
        End Function

        <Fact>
        Public Sub CreatesFillsProtectsSavesAndReopensASession()
            Dim sessionPath As String = MakeSession("estimate.aces", "secret")
            ' Fully qualified, because the test namespace AcesFile hides the library's namespace
            ' of the same name.
            Assert.True(Global.WeldeMex.Aceit.AcesFile.AcesFile.IsACESFile(sessionPath))

            Dim reopened = mLibrary.Open(sessionPath, "secret")
            Assert.True(reopened.IsEncrypted)
            ' Sorted, so the test does not depend on the order FileList returns.
            Assert.Equal(New String() {"model.xml", "readme.txt"}, reopened.FileList.OrderBy(Function(n) n).ToArray())
            Assert.Equal("<model>first</model>", Encoding.UTF8.GetString(reopened.GetData("model.xml")))
            Assert.Equal("attached notes", Encoding.UTF8.GetString(reopened.GetData("readme.txt")))
            ' The attached file keeps its AttachedFiles category after being renamed.
            Assert.Equal(New String() {"readme.txt"}, reopened.GetFileListByType(FileCategoryEnum.AttachedFiles))
            mLibrary.Close(sessionPath)
        End Sub

        <Fact>
        Public Sub AFileRenamedAfterItWasSavedIsKeptByTheNextSave()
            Dim sessionPath As String = MakeSession("renamed.aces", "")
            Dim session = mLibrary.Open(sessionPath, "")
            ' This renames a file that already exists in the saved file, not one added in this
            ' session, and the next save has to keep it under the new name.
            Assert.True(session.RenameFile("readme.txt", "history.txt"))
            Assert.True(session.Save())
            mLibrary.Close(sessionPath)

            Dim reopened = mLibrary.Open(sessionPath, "")
            Assert.Equal(New String() {"history.txt", "model.xml"}, reopened.FileList.OrderBy(Function(n) n).ToArray())
            Assert.Equal("attached notes", Encoding.UTF8.GetString(reopened.GetData("history.txt")))
            mLibrary.Close(sessionPath)
        End Sub

        <Fact>
        Public Sub KeepsANonAsciiFileNameThroughSaveAndReopen()
            ' The name holds a character above the ASCII range, so it checks that names are stored
            ' and read back without loss.
            Dim name As String = "Kostensch" & ChrW(&HE4) & "tzung.xml"
            Dim sessionPath As String = Path.Combine(mFolder, "names.aces")
            Dim session = mLibrary.Open(sessionPath, "")
            Assert.True(session.SetData(name, Encoding.UTF8.GetBytes("<model/>"), FileCategoryEnum.SessionFiles))
            Assert.True(session.Save())
            mLibrary.Close(sessionPath)

            Dim reopened = mLibrary.Open(sessionPath, "")
            Assert.Equal(New String() {name}, reopened.FileList)
            Assert.Equal("<model/>", Encoding.UTF8.GetString(reopened.GetData(name)))
            mLibrary.Close(sessionPath)
        End Sub

        <Fact>
        Public Sub EncryptsAndDecryptsWithTheDesScheme()
            Dim filter As New EncryptionFilter(EncryptionSchemeEnum.DES, "secret")
            Dim data As Byte() = Encoding.UTF8.GetBytes("cost data")
            ' Only the round trip is checked: decrypting what was encrypted gives back the same
            ' bytes.
            Assert.Equal(data, filter.Decrypt(filter.Encrypt(data)))
        End Sub

        <Fact>
        Public Sub RefusesAWrongPassword()
            Dim sessionPath As String = MakeSession("locked.aces", "secret")
            ' Open with the wrong password still returns a session. The refusal shows when
            ' reading: GetData may throw or return Nothing, and either way data stays Nothing.
            Dim reopened = mLibrary.Open(sessionPath, "guess")
            Dim data As Byte() = Nothing
            Try
                data = reopened.GetData("model.xml")
            Catch ex As Exception
            End Try
            Assert.Null(data)
            mLibrary.Close(sessionPath)
        End Sub

        <Fact>
        Public Sub ReportsThatProtectionWasNotRemovedWithAWrongPassword()
            Dim sessionPath As String = MakeSession("guarded.aces", "secret")
            Dim session = mLibrary.Open(sessionPath, "guess")
            ' Removing protection needs the right password. With a wrong one, the status is Failed
            ' and the file stays encrypted.
            Assert.Equal(ModifyProtectionStatusEnum.Failed, session.ModifyProtection(ProtectionLevelEnum.None, ""))
            Assert.True(session.IsEncrypted)
            mLibrary.Close(sessionPath)
        End Sub

        <Fact>
        Public Sub RecoversTheUnsavedChangesOfASessionLeftOpen()
            Dim sessionPath As String = MakeSession("crashed.aces", "")
            Dim session = mLibrary.Open(sessionPath, "")
            ' The working copy's path is taken while the session is open: the session's temp
            ' folder plus the session file's name.
            Dim workingCopy As String = Path.Combine(session.TempFileFolder, Path.GetFileName(sessionPath))
            ' The pause puts the change made next at least a second after the saved file was
            ' written.
            Threading.Thread.Sleep(1100)
            Assert.True(session.SetData("model.xml", Encoding.UTF8.GetBytes("<model>unsaved</model>"), FileCategoryEnum.SessionFiles))
            ' Closed with True. The working copy must still hold the unsaved change afterwards, as
            ' the next lines require.
            mLibrary.Close(sessionPath, True)

            Assert.True(mLibrary.HasContentToRecover(workingCopy))
            Dim recovered = mLibrary.RecoverAndOpen(workingCopy)
            Assert.Equal("<model>unsaved</model>", Encoding.UTF8.GetString(recovered.GetData("model.xml")))
            Assert.Equal("attached notes", Encoding.UTF8.GetString(recovered.GetData("readme.txt")))
            ' The recovered session was opened under the working copy's path, so it is closed
            ' under that path.
            mLibrary.Close(workingCopy)
        End Sub

        <Fact>
        Public Sub RefusesToOpenAFileWhoseChecksumNoLongerMatches()
            Dim sessionPath As String = MakeSession("corrupt.aces", "")
            Dim bytes As Byte() = File.ReadAllBytes(sessionPath)
            ' XOR with &HFF flips every bit of the middle byte; for a 1000-byte file that is index
            ' 500. Open must then give Nothing rather than throw.
            bytes(bytes.Length \ 2) = CByte(bytes(bytes.Length \ 2) Xor &HFF)
            File.WriteAllBytes(sessionPath, bytes)
            Assert.Null(mLibrary.Open(sessionPath, ""))
        End Sub

    End Class

End Namespace
