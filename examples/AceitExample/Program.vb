Imports System.Text
Imports WeldeMex.Aceit.AcesFile
Imports WeldeMex.Aceit.Librarian
Imports WeldeMex.Aceit.Librarian.Inflation
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.Forms
Imports WeldeMex.Aceit.Util.Forms.Wizard
Imports WeldeMex.Aceit.Util.Progress
Imports WeldeMex.Aceit.Util.Rtf
Imports WeldeMex.Aceit.Workspace

''' <summary>
''' Runs the jobs of the ACEIT libraries in a scratch folder and prints what they give:
'''   AceitExample            session file, XML signing, RTF, file locations, packager, heartbeat, librarian
'''   AceitExample dialogs    also opens Util's dialogs one after another (each closes after 3 s)
''' </summary>
Module Program

    ''' <summary>
    ''' Each step runs in this fixed order and writes only inside the scratch folder. The dialogs
    ''' run only when the first argument is exactly "dialogs".
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim folder As String = Path.Combine(Path.GetTempPath(), "aceit-example")
        ' Deleting a previous run's leftovers lets every run start from an empty folder. The
        ' recursive delete throws if a file in it is still held open.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Directory.CreateDirectory(folder)

        SessionFile(folder)
        Signing()
        Report(folder)
        Console.WriteLine("File locations: user libraries in {0}", Environment.FileLocations.Path(Environment.FileLocationEnum.UserLibraries))
        Console.WriteLine("Licence check (no licence here): '{0}'", New Legacy.Environment().CheckMinimumRequirements(0))
        Packages(folder)
        Heartbeats()
        Libraries(folder)

        If args.Length > 0 AndAlso args(0) = "dialogs" Then Dialogs()
    End Sub

    ''' <summary>An ACE session file: made, filled, protected, saved and opened again.</summary>
    Private Sub SessionFile(ByVal folder As String)
        ' The library keeps sessions by path, so each Open below is paired with a Close on the
        ' same path.
        Dim library As New AcesLibrary()
        Dim sessionPath As String = Path.Combine(folder, "estimate.aces")
        ' The folder was just emptied, so this path has no file yet, and Open gives a new session
        ' to fill. The password is empty.
        Dim session As AcesFile = library.Open(sessionPath, "")
        session.SetData("model.xml", Encoding.UTF8.GetBytes("<model name=""Radar"" />"), FileCategoryEnum.SessionFiles)
        ' Protection is set before Save, so the saved file is protected, and the reopen below has
        ' to pass the same password.
        session.ModifyProtection(ProtectionLevelEnum.UserPassword, "secret")
        session.Save()
        ' Closing before the second Open makes the reopened session read what Save wrote to disk.
        library.Close(sessionPath)

        session = library.Open(sessionPath, "secret")
        Console.WriteLine("Session file {0}: {1}", Path.GetFileName(sessionPath), String.Join(", ", session.FileList))
        Console.WriteLine("  model.xml = {0}", Encoding.UTF8.GetString(session.GetData("model.xml")))
        library.Close(sessionPath)
    End Sub

    ''' <summary>An estimate signed with an RSA key, checked as it is and after a change.</summary>
    Private Sub Signing()
        Dim key As New RsaKeyPair("example")
        ' Sign embeds the signature in the XML it returns. The same key pair checks it on the next
        ' line.
        Dim signed As String = Xml.EnvelopedSignature.Sign("<estimate cost=""125.5"" />", key)
        Console.WriteLine("Signed estimate verifies: {0}", New Xml.EnvelopedSignature(signed).Verify(key))
        ' Replacing the cost in the signed text changes the signed content, so Verify on the
        ' altered copy is expected to print False.
        Console.WriteLine("Changed estimate verifies: {0}", New Xml.EnvelopedSignature(signed.Replace("125.5", "99")).Verify(key))
    End Sub

    Private Sub Report(ByVal folder As String)
        Dim document As New RtfDocument()
        ' Only this first text is set to bold. The second AddText passes no Bold and is left at
        ' its default.
        document.AddText("Cost summary", Bold:=ValueSettingEnum.rtfValueOn)
        document.AddText("Radar: 125.5")
        File.WriteAllText(Path.Combine(folder, "summary.rtf"), document.RichText)
        ' The length counted is that of the RTF markup, not of the visible text.
        Console.WriteLine("RTF report written: {0} characters", document.RichText.Length)
    End Sub

    ''' <summary>A zip archive made through the packager, then opened again and read.</summary>
    Private Sub Packages(ByVal folder As String)
        Dim zipPath As String = Path.Combine(folder, "library.zip")
        Dim packager As New Packager()
        ' The path does not exist yet, so this gives a new, empty archive. Entries are then
        ' created inside it by opening them with the File type.
        Dim archive As FileSource = packager.Open(zipPath, SourceTypeEnum.Archive)
        ' The key is set before the entry is written and committed. The reopened archive below
        ' needs a matching DecryptionKey to read the entry.
        archive.EncryptionKey = New PasswordKey("example", Date.Now, "open sesame")
        archive.Open("rates.xml", SourceTypeEnum.File).SetData("<rates year=""2024"" />", TextEncodingEnum.UTF8)
        archive.Commit(False)
        Console.WriteLine("New archive {0}: {1} files", Path.GetFileName(zipPath), archive.Children.Count)

        ' A fresh Packager makes the read go through the committed file rather than the objects
        ' that built it.
        Dim reopened As FileSource = New Packager().Open(zipPath, SourceTypeEnum.Archive)
        Dim rates As FileSource = FileSource.FindFileSource(reopened.Children, "rates.xml", SourceTypeEnum.File)
        ' With no decryption key set yet, this prints the entry's data status instead of reading
        ' it.
        Console.WriteLine("Archive {0}: rates.xml without password -> {1}", Path.GetFileName(zipPath), rates.GetDataStatus())
        ' The key is set on the archive, not on the entry, and after the entry was found. The read
        ' on the next line goes through that archive key.
        reopened.DecryptionKey = New PasswordKey("example", Date.Now, "open sesame")
        Console.WriteLine("  with password -> {0}", rates.GetData(TextEncodingEnum.UTF8))
    End Sub

    ''' <summary>Two clients' heartbeats registered with a packager whose LED sits on a form.</summary>
    Private Sub Heartbeats()
        Using window As New Form()
            ' The packager's LED is placed on the window. The Using block disposes the window only
            ' after Stop, so the window outlives the beating packager.
            Dim beating As New Packager(New Led(window, LedColorEnum.Green, False), False, True)
            Dim clients() As Heartbeat = {New Heartbeat("estimator"), New Heartbeat("reviewer")}
            For Each client As Heartbeat In clients
                ' Registration gives each client its id through Heartbeat.Register, so Id no
                ' longer reads -1.
                beating.RegisterHeartbeat(client)
            Next
            ' 1200 ms is longer than one one-second beat, so each client should have heard at
            ' least one beat. A client that heard none still holds Date.MinValue, which prints as
            ' 00:00:00.
            Threading.Thread.Sleep(1200)
            For Each client As Heartbeat In clients
                Console.WriteLine("Heartbeat {0} (id {1}) last heard {2:HH:mm:ss}", client.Name, client.Id, client.LastBeat)
            Next
            beating.Stop()
        End Using
    End Sub

    ''' <summary>
    ''' A system library folder holding an appropriation set signed with the librarian's key: the
    ''' librarian loads it, checks the signature and inflates with it.
    ''' </summary>
    Private Sub Libraries(ByVal folder As String)
        ' The key is read from signing.key beside the executable. DirectCast throws if KeyFactory
        ' builds a key that is not an ISigningKey.
        Dim signingKey = DirectCast(KeyBase.KeyFactory(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "signing.key"))), ISigningKey)
        Dim navy As New AppropriationSet() With {.Name = "Navy"}
        Dim apn As New Appropriation(navy.Appropriations) With {.Name = "Aircraft Procurement", .Code = 1506, .Term = "APN", .BaseYear = 2024, .SigningKey = signingKey}
        ' One row of rates for each year, with its compound and composite values. Inflate below
        ' works between the two years held here.
        apn.InflationRates.Add(New InflationRates(2024) With {.Compound = 1.0, .Composite = 1.021})
        apn.InflationRates.Add(New InflationRates(2025) With {.Compound = 1.022, .Composite = 1.043})
        navy.Appropriations.Add(apn)
        Dim system As String = Path.Combine(folder, "System Libraries")
        ' The folder is created first because WriteAllText does not create folders. The set is
        ' written under the Inflation subfolder of the root that the librarian is given.
        Directory.CreateDirectory(Path.Combine(system, "Inflation"))
        File.WriteAllText(Path.Combine(system, "Inflation", "Navy.appropriations"), navy.GetXml())

        Dim librarian As New AceitLibrarian(New Packager(), system)
        ' Takes the first set the librarian loaded and that set's first appropriation. First
        ' throws if no set was loaded.
        Dim loaded As Appropriation = New InflationLibrarian().GetInflationSets(librarian, -1, False).Cast(Of AppropriationSet)().First().Appropriations(0)
        Console.WriteLine("Librarian: {0} ({1}) signed by the librarian's key: {2}", loaded.Name, loaded.Term, loaded.IsSigned)
        Console.WriteLine("  100 in 2024 dollars = {0:0.00} in 2025 dollars (base year), {1:0.00} then-year",
                          loaded.Inflate(100, 2024, 2025, InflationMethodEnum.ByToBy), loaded.Inflate(100, 2024, 2025, InflationMethodEnum.ByToTy))
    End Sub

#Region "Dialogs"

    Private Sub Dialogs()
        ' A Windows Forms timer ticks on the UI thread, also while a modal dialog's message loop
        ' runs. Every 3 s it closes the newest open form, which is the dialog on top, so
        ' ShowDialog returns and the next step begins.
        Dim closer As New Timer() With {.Interval = 3000}
        AddHandler closer.Tick, Sub()
                                    Dim forms = Application.OpenForms
                                    ' Application.OpenForms keeps forms in the order they opened,
                                    ' so the last one is the newest. The count check skips ticks
                                    ' that come while no form is open.
                                    If forms.Count > 0 Then forms(forms.Count - 1).Close()
                                End Sub
        closer.Start()

        Console.WriteLine("Input: {0}", InputDialog.InputBox("Name of the estimate:", "Input", "Radar"))

        Dim data As New Matrix(Of String)(String.Empty)
        ' Both sizes are set before the cells are written, so indices 0 to 2 exist in each
        ' direction.
        data.RowCount = 3
        data.ColumnCount = 3
        For Each cell In {New With {.R = 0, .C = 0, .T = "Item"}, New With {.R = 0, .C = 1, .T = "2024"}, New With {.R = 0, .C = 2, .T = "2025"},
                          New With {.R = 1, .C = 0, .T = "Radar"}, New With {.R = 1, .C = 1, .T = "125.5"}, New With {.R = 1, .C = 2, .T = "131.0"},
                          New With {.R = 2, .C = 0, .T = "Sonar"}, New With {.R = 2, .C = 1, .T = "80.0"}, New With {.R = 2, .C = 2, .T = "84.2"}}
            data(cell.R, cell.C) = cell.T
        Next
        ' One header row and one header column make the first row name the columns and the first
        ' column name the items.
        Dim grid As New MatrixForm(Of String)("Costs (grid)", data, "Then-year dollars, millions") With {.HeaderRowCount = 1, .HeaderColumnCount = 1}
        grid.ShowDialog()

        Dim wizard As New ExampleWizard()
        wizard.ShowDialog()

        Dim progress As New ProgressForm(ProgressFeaturesFlags.Status Or ProgressFeaturesFlags.Cancel, "Calculating")
        ' A value of 6 against a target of 10 shows the task as six tenths done.
        progress.Task(0).Target = 10
        progress.Task(0).Value = 6
        progress.Task(0).Status = "Inflating costs..."
        progress.ShowDialog()

        Try
            ' The exception is thrown and caught so that it carries a stack trace when it is
            ' displayed.
            Throw New InvalidOperationException("The estimate could not be calculated.")
        Catch ex As InvalidOperationException
            Exceptions.Exception.Display(ex)
        End Try

        Dim logged As New LoggedException("Some libraries could not be loaded", Exceptions.ErrorSeverityEnum.Warning)
        ' The entries carry no inner exception, so HasInnerExceptions is False for this log.
        logged.AddLogEntry("Custom.zip: the signature does not verify")
        logged.AddLogEntry("Shared.zip: not found")
        Exceptions.Exception.Display(logged)
        ' Stopping the timer after the last dialog keeps it from closing any other form later.
        closer.Stop()
    End Sub

    Private Class ExampleWizard
        Inherits WizardForm

        Public Sub New()
            Text = "New estimate (wizard)"
            HasNext = True
            CanFinish = True
            ' The cards are built from the inside out. Step 2 is made first and passed as step 1's
            ' next card, and its own Nothing ends the chain.
            SetActiveCard(New ExampleCard(Me, "Step 1: choose the WBS for the new estimate.", New ExampleCard(Me, "Step 2: choose the inflation set.", Nothing)))
        End Sub
    End Class

    Private Class ExampleCard
        Inherits WizardCardBase

        Private ReadOnly mNextCard As WizardCardBase

        Public Sub New(ByVal wizard As WizardForm, ByVal text As String, ByVal nextCard As WizardCardBase)
            MyBase.New(wizard)
            mNextCard = nextCard
            Container.Controls.Add(New Label() With {.Text = text, .AutoSize = True, .Location = New System.Drawing.Point(16, 16)})
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As WizardCardLeavingEventArgs)
            ' On leaving a card, the wizard is told which card comes next. For the last card this
            ' is Nothing.
            e.NextCard = mNextCard
        End Sub
    End Class

#End Region

End Module
