Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Progress
Imports WeldeMex.Aceit.Util.Rtf
Imports WeldeMex.Aceit.Util.Settings

Namespace UtilSuite

    ' Rich text read into sections, and tables grown and cloned.
    Public Class RtfTranslationTests

        <Fact>
        Public Sub TranslatedRichTextGoesAfterTheExistingSectionsWithoutItsPicture()
            Dim document As New RtfDocument()
            document.AddText("Cost Summary")
            Dim pasted As String = "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 Radar{\pict\pngblip 89504e47}\par}"

            document.AddRichText(pasted, TranslationModeEnum.rtfTranslateAll)

            Dim texts = document.Sections.Select(Function(section) section.Text).ToList()
            Assert.Equal({"Cost Summary", "Radar"}, texts)
            Assert.Equal("Arial", document.Fonts(document.Sections(1).FontNumber))
        End Sub

        <Fact>
        Public Sub ATableGrowsAgainAfterShrinkingAndAFreshTableClones()
            Dim table As New RtfTable()
            table.SetSize(5, 2)
            table.RowCount = 2
            table.RowCount = 3
            Assert.Equal(3, table.RowCount)
            Assert.NotNull(table(2, 1))

            Assert.NotNull(New RtfTable().Clone())
        End Sub

    End Class

    ' Matrix cells, log files, file names and progress figures.
    Public Class MatrixAndPathTests

        <Fact>
        Public Sub NewCellsTakeTheInitializerAndTheOnlyColumnCanBeDeleted()
            Dim grid As New Matrix(Of String)("-")
            grid.RowCount = 2
            grid.ColumnCount = 2
            grid(0, 0) = "Radar"
            grid.RowCount = 3
            Assert.Equal({"Radar", "-", "-", "-", "-", "-"}, {grid(0, 0), grid(0, 1), grid(1, 0), grid(1, 1), grid(2, 0), grid(2, 1)})

            Dim column As New Matrix(Of String)("-")
            column.RowCount = 2
            column.ColumnCount = 1
            column.Delete(Matrix(Of String).ItemTypeEnum.Column, 0)
            Assert.Equal(0, column.ColumnCount)
            column.ColumnCount = 1
            Assert.Equal("-", column(1, 0))
        End Sub

        <Fact>
        Public Sub AFileLogWithoutANameKeepsTheLineInItsList()
            Dim log As New Log(Log.ModeEnum.File)
            log.Append("Run regasm")
            Assert.Equal({"Run regasm"}, log.List)
        End Sub

        <Fact>
        Public Sub EncodedNamesOfDevicesDecodeToTheOriginal()
            For Each name In {"NUL", "&CON"}
                Dim encoded As String = Files.EncodeName(name)
                Assert.NotEqual(name, encoded)
                Assert.Equal(name, Files.DecodeName(encoded))
            Next
        End Sub

        <Fact>
        Public Sub ShortensPathsInADriveRootAndOnAShare()
            Dim sep As String = IO.Path.DirectorySeparatorChar
            Dim longName As String = New String("x"c, 40) & ".aces"
            Assert.Equal("C:" & sep & longName, Files.ShortenPath("C:" & sep & longName, 20))
            Assert.Equal(sep & sep & "server" & sep & "..." & sep & longName,
                         Files.ShortenPath(sep & sep & "server" & sep & "share" & sep & "costs" & sep & longName, 20))
        End Sub

        <Fact>
        Public Sub NothingToProcessGivesZeroPercent()
            Assert.Equal(0D, New ProgressEventArgs(ProgressStateEnum.Progression, "Converting", 0, 0).Percent)
            Assert.Equal(0D, New ProgressEventArgs(ProgressStateEnum.Progression, 0, 0).Percent)
        End Sub

    End Class

    ' Form layouts kept in the settings file.
    Public Class FormLayoutTests
        Implements IDisposable

        Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "form-layout-tests-" & Guid.NewGuid().ToString("N"))

        Public Sub Dispose() Implements IDisposable.Dispose
            If Directory.Exists(mFolder) Then Directory.Delete(mFolder, True)
        End Sub

        <Fact>
        Public Sub ASessionThatNeverOpensTheFormKeepsItsStoredSize()
            Dim first As New OptionsCollection(mFolder) With {.ElementName = "User", .CurrentVersion = "1"}
            Dim layout As New FormOptions("Main Form")
            first.Add(layout)
            Using form As New System.Windows.Forms.Form() With {.Size = New System.Drawing.Size(300, 200)}
                layout.Attach(form)
            End Using
            first.Save()

            Dim second As New OptionsCollection(mFolder) With {.ElementName = "User"}
            second.Load()
            second.Save()

            Dim third As New OptionsCollection(mFolder) With {.ElementName = "User"}
            third.Load()
            Using reopened As New System.Windows.Forms.Form()
                DirectCast(third("Forms.MainForm"), FormOptions).Attach(reopened)
                Assert.Equal(New System.Drawing.Size(300, 200), reopened.Size)
            End Using
        End Sub

    End Class

End Namespace
