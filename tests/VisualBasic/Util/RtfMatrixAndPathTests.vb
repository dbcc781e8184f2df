Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Progress
Imports WeldeMex.Aceit.Util.Rtf

Namespace UtilSuite

    ' Rich text read into sections, and tables grown and cloned.
    Public Class RtfTranslationTests

        <Fact>
        Public Sub TranslatedRichTextGoesAfterTheExistingSectionsWithoutItsPicture()
            Dim document As New RtfDocument()
            document.AddText("Cost Summary")
            ' The pasted rich text has its own font table (f0 = Arial), one line of text and an
            ' embedded picture group.
            Dim pasted As String = "{\rtf1\ansi{\fonttbl{\f0 Arial;}}\f0 Radar{\pict\pngblip 89504e47}\par}"

            ' Translating everything should append one section, after the existing "Cost Summary"
            ' section, that holds only the text "Radar" and nothing from the picture group.
            document.AddRichText(pasted, TranslationModeEnum.rtfTranslateAll)

            Dim texts = document.Sections.Select(Function(section) section.Text).ToList()
            Assert.Equal({"Cost Summary", "Radar"}, texts)
            ' The new section's FontNumber indexes the document's own Fonts list. The pasted font
            ' table must therefore be merged in, so that the lookup gives "Arial".
            Assert.Equal("Arial", document.Fonts(document.Sections(1).FontNumber))
        End Sub

        <Fact>
        Public Sub ATableGrowsAgainAfterShrinkingAndAFreshTableClones()
            Dim table As New RtfTable()
            ' The table is sized, shrunk to 2 rows, then grown to 3. The regrown row must hold
            ' real cells, so the cell at (2, 1) is not Nothing.
            table.SetSize(5, 2)
            table.RowCount = 2
            table.RowCount = 3
            Assert.Equal(3, table.RowCount)
            Assert.NotNull(table(2, 1))

            ' A table that was never sized must still clone without failing.
            Assert.NotNull(New RtfTable().Clone())
        End Sub

    End Class

    ' Matrix cells, log files, file names and progress figures.
    Public Class MatrixAndPathTests

        <Fact>
        Public Sub NewCellsTakeTheInitializerAndTheOnlyColumnCanBeDeleted()
            ' The constructor argument "-" is the value every new cell starts with.
            Dim grid As New Matrix(Of String)("-")
            grid.RowCount = 2
            grid.ColumnCount = 2
            grid(0, 0) = "Radar"
            ' Growing from 2 to 3 rows must keep "Radar" at (0, 0) and fill the rest with "-".
            ' That gives the six values checked below, read row by row across both columns.
            grid.RowCount = 3
            Assert.Equal({"Radar", "-", "-", "-", "-", "-"}, {grid(0, 0), grid(0, 1), grid(1, 0), grid(1, 1), grid(2, 0), grid(2, 1)})

            Dim column As New Matrix(Of String)("-")
            column.RowCount = 2
            column.ColumnCount = 1
            ' Deleting the only column must leave 0 columns. Adding a column back then fills both
            ' rows with the initializer, so (1, 0) reads "-".
            column.Delete(Matrix(Of String).ItemTypeEnum.Column, 0)
            Assert.Equal(0, column.ColumnCount)
            column.ColumnCount = 1
            Assert.Equal("-", column(1, 0))
        End Sub

        <Fact>
        Public Sub AFileLogWithoutANameKeepsTheLineInItsList()
            ' This log is in File mode but has no file name. Appended lines must still be kept in
            ' List.
            Dim log As New Log(Log.ModeEnum.File)
            log.Append("Run regasm")
            Assert.Equal({"Run regasm"}, log.List)
        End Sub

        <Fact>
        Public Sub EncodedNamesOfDevicesDecodeToTheOriginal()
            ' Each device name must change when encoded and come back unchanged when decoded.
            For Each name In {"NUL", "&CON"}
                Dim encoded As String = Files.EncodeName(name)
                Assert.NotEqual(name, encoded)
                Assert.Equal(name, Files.DecodeName(encoded))
            Next
        End Sub

        <Fact>
        Public Sub ShortensPathsInADriveRootAndOnAShare()
            Dim sep As String = IO.Path.DirectorySeparatorChar
            ' The file name is 40 x's plus ".aces", 45 characters in all, so it is already longer
            ' than the 20 asked for.
            Dim longName As String = New String("x"c, 40) & ".aces"
            ' A file directly under a drive root has no folder that could be dropped, so the path
            ' is expected back unchanged.
            Assert.Equal("C:" & sep & longName, Files.ShortenPath("C:" & sep & longName, 20))
            ' On a share, the server part and the file name stay, and the folders between them,
            ' "share" and "costs", collapse into "...".
            Assert.Equal(sep & sep & "server" & sep & "..." & sep & longName,
                         Files.ShortenPath(sep & sep & "server" & sep & "share" & sep & "costs" & sep & longName, 20))
        End Sub

        <Fact>
        Public Sub NothingToProcessGivesZeroPercent()
            ' With 0 of 0 items done, Percent must be 0 rather than an error from dividing by
            ' zero. Both constructor overloads are checked, with and without a message.
            Assert.Equal(0D, New ProgressEventArgs(ProgressStateEnum.Progression, "Converting", 0, 0).Percent)
            Assert.Equal(0D, New ProgressEventArgs(ProgressStateEnum.Progression, 0, 0).Percent)
        End Sub

    End Class

End Namespace
