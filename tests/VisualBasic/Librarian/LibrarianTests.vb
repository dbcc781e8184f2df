Imports WeldeMex.Aceit.Librarian
Imports WeldeMex.Aceit.Librarian.Inflation
Imports WeldeMex.Aceit.Librarian.Methodology
Imports WeldeMex.Aceit.Librarian.Wbs
Imports WeldeMex.Aceit.Workspace

Namespace LibrarianSuite

    ' The librarian loads the system library (a folder) and the user's (Custom.zip) through the packager.
    Public Class LibrarianTests
        Implements IDisposable

        ''' <summary>
        ''' Each test instance gets its own temp root, which Dispose deletes.
        ''' </summary>
        Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "librarian-tests-" & Guid.NewGuid().ToString("N"))

        Public Sub Dispose() Implements IDisposable.Dispose
            If Directory.Exists(mFolder) Then Directory.Delete(mFolder, True)
        End Sub

        ''' <summary>
        ''' Builds one appropriation set whose compound index rises from 1.0 to 1.03 between 2020
        ''' and 2021. The code and term vary so that two libraries built from it can be told apart.
        ''' </summary>
        Private Shared Function MakeSetXml(ByVal code As Integer, ByVal term As String) As String
            Dim appropriations As New AppropriationSet() With {.Name = "Navy", .Table = "Navy Indices", .Description = "Navy Indices", .Revision = New Date(2020, 2, 1)}
            Dim appropriation As New Appropriation(appropriations.Appropriations) With {.Name = term, .Code = code, .Term = term, .BaseYear = 2020}
            appropriation.InflationRates.Add(New InflationRates(2020) With {.Compound = 1.0, .Composite = 1.02})
            appropriation.InflationRates.Add(New InflationRates(2021) With {.Compound = 1.03, .Composite = 1.05})
            appropriations.Appropriations.Add(appropriation)
            Return appropriations.GetXml()
        End Function

        <Fact>
        Public Sub LoadsTheSystemFolderAndTheUsersCustomZip()
            Dim system As String = Path.Combine(mFolder, "System")
            ' The system library is a plain folder, and inflation sets are files with the
            ' .appropriations extension under its Inflation subfolder.
            Directory.CreateDirectory(Path.Combine(system, "Inflation"))
            File.WriteAllText(Path.Combine(system, "Inflation", "Navy.appropriations"), MakeSetXml(1506, "APN"))

            Dim user As String = Path.Combine(mFolder, "User")
            Directory.CreateDirectory(user)
            Using zip As New Ionic.Zip.ZipFile()
                ' Inside Custom.zip, the entry path mirrors the folder layout, with the Inflation
                ' folder and then the file.
                zip.AddEntry("Inflation/Mine.appropriations", Text.Encoding.UTF8.GetBytes(MakeSetXml(1804, "OMN")))
                zip.Save(Path.Combine(user, "Custom.zip"))
            End Using

            ' Two roots give two top-level libraries, in the order passed: system first, then
            ' user.
            Dim librarian As New AceitLibrarian(New Packager(), system, user)
            Assert.Equal(2, librarian.Libraries.Count)
            Dim systemInflation = DirectCast(librarian.Libraries(0).Libraries(0), InflationLibrary)
            Assert.True(systemInflation.IsSystem)
            Dim navy = DirectCast(systemInflation.InflationSets(0), AppropriationSet)
            ' ByToBy gives 100 * 1.03 / 1.0 = 103.
            Assert.Equal(103.0, navy.Appropriations(0).Inflate(100, 2020, 2021, InflationMethodEnum.ByToBy), 6)

            ' The user root has one more level than the system root. Libraries(1).Libraries(0) is
            ' the custom library, and its own Libraries(0) is the inflation library.
            Dim custom As Library = librarian.Libraries(1).Libraries(0)
            Assert.False(custom.IsSystem)
            Dim mine = DirectCast(DirectCast(custom.Libraries(0), InflationLibrary).InflationSets(0), AppropriationSet)
            Assert.Equal("OMN", mine.Appropriations(0).Term)
        End Sub

        <Fact>
        Public Sub NewInflationSetsAddedToALibraryAreSaved()
            Dim folder As String = Path.Combine(mFolder, "Shared")
            Directory.CreateDirectory(Path.Combine(folder, "Inflation"))
            File.WriteAllText(Path.Combine(folder, "Inflation", "Navy.appropriations"), MakeSetXml(1506, "APN"))
            ' Only one root is passed, so Libraries(0).Libraries(0) is the Inflation folder.
            Dim inflation = DirectCast(New AceitLibrarian(New Packager(), folder).Libraries(0).Libraries(0), InflationLibrary)
            Dim army As New AppropriationSet() With {.Name = "Army", .Table = "Army Indices"}
            Dim rdt As New Appropriation(army.Appropriations) With {.Name = "RDT&E", .Code = 2040, .Term = "RDTE", .BaseYear = 2022}
            rdt.InflationRates.Add(New InflationRates(2022) With {.Compound = 1.0, .Composite = 1.01})
            rdt.InflationRates.Add(New InflationRates(2023) With {.Compound = 1.04, .Composite = 1.05})
            army.Appropriations.Add(rdt)
            ' The new set is added only in memory. Nothing reaches disk until Commit.
            inflation.InflationSets.Add(army)
            ' A set still empty has no file to read yet.
            inflation.InflationSets.Add(New DiscountSet("Rates to come", Nothing, Nothing))
            inflation.Commit()

            ' A fresh librarian reads the folder again, so the assertions see only what Commit
            ' wrote.
            Dim reloaded = DirectCast(New AceitLibrarian(New Packager(), folder).Libraries(0).Libraries(0), InflationLibrary)
            ' The names are sorted because the test does not rely on the order in which sets are
            ' loaded.
            Dim names = reloaded.InflationSets.Cast(Of InflationSet)().Select(Function(s) s.Name).OrderBy(Function(n) n).ToArray()
            Assert.Equal(New String() {"Army", "Navy", "Rates to come"}, names)
            Dim saved = DirectCast(reloaded.InflationSets.Cast(Of InflationSet)().First(Function(s) s.Name = "Army"), AppropriationSet)
            ' 100 * 1.04 / 1.0 = 104, which shows the rates were saved as well as the name.
            Assert.Equal(104.0, saved.Appropriations(0).Inflate(100, 2022, 2023, InflationMethodEnum.ByToBy), 6)
        End Sub

        <Fact>
        Public Sub ALibrarysDefinitionIsSavedAsEditedAndItsFileGoesWhenItIsCleared()
            Dim folder As String = Path.Combine(mFolder, "Shared")
            Directory.CreateDirectory(Path.Combine(folder, "Inflation"))
            File.WriteAllText(Path.Combine(folder, "Inflation", "library.rtf"), "Navy rates")
            ' The library's definition text is kept in library.rtf in the Inflation folder.
            Dim rtf As String = Path.Combine(folder, "Inflation", "library.rtf")

            ' Set before the old text was ever read.
            Dim inflation As Library = New AceitLibrarian(New Packager(), folder).Libraries(0).Libraries(0)
            inflation.Definition.Content = "Navy rates 2021"
            inflation.Commit()
            ' Commit writes the new content even though the old text was never read.
            Assert.Equal("Navy rates 2021", File.ReadAllText(rtf))

            inflation = New AceitLibrarian(New Packager(), folder).Libraries(0).Libraries(0)
            ' The new text differs from the saved one only by case, and Commit still writes it.
            inflation.Definition.Content = "NAVY RATES 2021"
            inflation.Commit()
            Assert.Equal("NAVY RATES 2021", File.ReadAllText(rtf))

            inflation = New AceitLibrarian(New Packager(), folder).Libraries(0).Libraries(0)
            inflation.Definition.Content = String.Empty
            ' Clearing the content to an empty string makes Commit delete the file rather than
            ' write an empty one.
            inflation.Commit()
            Assert.False(File.Exists(rtf))
        End Sub

        <Fact>
        Public Sub InflatesThroughTheActiveInflationTablesOfTheLibraries()
            Dim system As String = Path.Combine(mFolder, "System")
            Directory.CreateDirectory(Path.Combine(system, "Inflation"))
            File.WriteAllText(Path.Combine(system, "Inflation", "Navy.appropriations"), MakeSetXml(1506, "APN"))
            Dim librarian As New AceitLibrarian(New Packager(), system)

            Dim cache As New AppropriationCache("session")
            ' The table comes back named after the set's Table value, "Navy Indices".
            Dim tables As InflationTableCollection = New InflationLibrarian().GetInflationTables(librarian, -1, False)
            Assert.Equal("Navy Indices", tables(0).Name)
            ' Before the table is active, the cache cannot find APN.
            Assert.Throws(Of AppropriationNotFoundException)(Function() cache.InflateByTerm("APN", 100, 2020, 2021, InflationMethodEnum.ByToBy))
            cache.ActiveTables.Add(tables(0))
            Assert.Equal(103.0, cache.InflateByTerm("APN", 100, 2020, 2021, InflationMethodEnum.ByToBy), 6)
            ' The appropriation found in a table is kept in the cache.
            Assert.True(cache.HasAppropriationCode(1506))
        End Sub

        <Fact>
        Public Sub GathersTheCersOfTheMethodologyLibraries()
            ' The CER is built with no owning library, serialized with GetXml, and written as
            ' library.methodology under a Methodology folder.
            Dim methodology As New MethodologyFile(CType(Nothing, Library))
            methodology.Cers.Add(New Cer(CType(Nothing, Library), "<cer-item description=""Radar cost"" equation=""A*Weight^B"" Fee=""0.1"" />"))
            Dim system As String = Path.Combine(mFolder, "System")
            Directory.CreateDirectory(Path.Combine(system, "Methodology"))
            File.WriteAllText(Path.Combine(system, "Methodology", "library.methodology"), methodology.GetXml())

            Dim librarian As New AceitLibrarian(New Packager(), system)
            ' GetCers gathers the CERs across the librarian's libraries, with every visibility
            ' included.
            Dim cers As CerCollection = New MethodologyLibrarian().GetCers(librarian, -1, False, WeldeMex.Aceit.Util.Collections.HierarchicalVisibilityEnum.All)
            Dim radar = DirectCast(cers(0), Cer)
            Assert.Equal("Radar cost", radar.Description)
            ' The equation text survives loading, and ToString gives back what was written.
            Assert.Equal("A*Weight^B", radar.Equation.ToString())
            ' The Fee attribute is read back as the text "0.1".
            Assert.Equal("0.1", radar(FieldIdEnum.Fee))
        End Sub

        <Fact>
        Public Sub GathersTheVariablesPhasesAndSubjectsOfTheWbsLibraries()
            Dim system As String = Path.Combine(mFolder, "System")
            Directory.CreateDirectory(Path.Combine(system, "WBS"))
            ' One library.wbs file holds all three lists: variables, phases and subjects.
            File.WriteAllText(Path.Combine(system, "WBS", "library.wbs"),
                "<wbs><variables><variable name=""WT"" description=""Weight"" Units=""lb"" /></variables>" &
                "<phases><phase code=""D"" description=""Development"" /></phases>" &
                "<subjects><subject keyword=""AV"" description=""Avionics"" /></subjects></wbs>")

            Dim wbs As New WbsLibrarian()
            Dim librarian As New AceitLibrarian(New Packager(), system)
            Dim weight As Variable = wbs.GetVariables(librarian, -1, False)(0)
            Assert.Equal("Weight", weight.Description)
            ' Extra attributes such as Units become fields of the variable.
            Assert.Equal("lb", weight(FieldIdEnum.Units))
            ' Phases are looked up by code and subjects by keyword, and each lookup returns the
            ' description.
            Assert.Equal("Development", wbs.GetPhases(librarian, -1, False)("D"))
            Assert.Equal("Avionics", wbs.GetSubjects(librarian, -1, False)("AV"))
        End Sub

    End Class

End Namespace
