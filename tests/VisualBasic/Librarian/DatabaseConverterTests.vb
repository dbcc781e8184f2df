Imports System.Data.SQLite
Imports WeldeMex.Aceit.Librarian
Imports WeldeMex.Aceit.Librarian.Inflation
Imports WeldeMex.Aceit.Librarian.Wbs
Imports TriState = WeldeMex.Aceit.Util.TriState

Namespace LibrarianSuite

    ' The legacy conversion reads inflation tables from an old custom database (here SQLite).
    Public Class DatabaseConverterTests
        Implements IDisposable

        ''' <summary>
        ''' Each test instance gets its own temp folder with a unique suffix, so tests running side
        ''' by side never share a custom.db. Nothing creates the folder until MakeCustomDatabase
        ''' runs.
        ''' </summary>
        Private ReadOnly mFolder As String = Path.Combine(Path.GetTempPath(), "converter-tests-" & Guid.NewGuid().ToString("N"))

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Pooled SQLite connections can keep a handle open on custom.db. Clearing the pools
            ' first lets the recursive delete below remove the folder.
            SQLiteConnection.ClearAllPools()
            If Directory.Exists(mFolder) Then Directory.Delete(mFolder, True)
        End Sub

        ''' <summary>
        ''' Builds custom.db with the legacy tables the converter reads. Table '1' has one
        ''' appropriation and two index years. Table '2' has none. There are two CER libraries with
        ''' no definition, and two WBS items whose parent is NEWFAA.
        ''' </summary>
        Private Sub MakeCustomDatabase()
            Directory.CreateDirectory(mFolder)
            Using connection As New SQLiteConnection("Data Source=" & Path.Combine(mFolder, "custom.db"))
                connection.Open()
                For Each statement As String In {
                    "CREATE TABLE INFTABLE (inftableid TEXT, descriptio TEXT, yeartype TEXT, fystartmon TEXT, asofdate TEXT)",
                    "CREATE TABLE APPROP (appid TEXT, term TEXT, descriptio TEXT, agency TEXT, baseyear INTEGER, currency TEXT, phase TEXT, revisionda TEXT, sourcecode TEXT, sourcedesc TEXT, inftableid TEXT)",
                    "CREATE TABLE INDICES (year INTEGER, raw REAL, weighted REAL, appid TEXT, inftableid TEXT)",
                    "INSERT INTO INFTABLE VALUES ('1', 'Navy Indices 2010', 'C', NULL, '2010-02-01')",
                    "INSERT INTO INFTABLE VALUES ('2', 'Old Indices 2009', 'C', NULL, '2009-02-01')",
                    "INSERT INTO APPROP VALUES ('1506', 'APN', 'Aircraft Procurement', 'NAVY', 2010, 'USD', 'P', '2010-01-15', 'S1', 'Budget', '1')",
                    "INSERT INTO INDICES VALUES (2010, 1.0, 1.02, '1506', '1')",
                    "INSERT INTO INDICES VALUES (2011, 1.025, 1.05, '1506', '1')",
                    "CREATE TABLE CERLIB (cerlibid TEXT, descriptio TEXT, definition BLOB)",
                    "INSERT INTO CERLIB VALUES ('1', 'USCM8 CERs', NULL)",
                    "INSERT INTO CERLIB VALUES ('2', 'USAF CERs', NULL)",
                    "CREATE TABLE WBSITEMS (uniqueid TEXT, itemname TEXT, parentid TEXT, expansioni TEXT, phase TEXT, wbsnumber TEXT, cesnumber TEXT, approp TEXT, cersubject TEXT, defid TEXT, wbsorder INTEGER, editwbs TEXT, execcodes TEXT)",
                    "INSERT INTO WBSITEMS VALUES ('u1', 'Air Vehicle', 'NEWFAA', '0', 'D', '1.1', 'C1', '3010', NULL, NULL, 1, NULL, NULL)",
                    "INSERT INTO WBSITEMS VALUES ('u2', 'Training', 'NEWFAA', '0', 'D', '1.2', 'C2', '3010', NULL, NULL, 2, NULL, NULL)"}
                    ' Each string runs as its own command, in array order, so every CREATE TABLE
                    ' comes before the INSERTs that fill it.
                    Using command As New SQLiteCommand(statement, connection)
                        command.ExecuteNonQuery()
                    End Using
                Next
            End Using
        End Sub

        <Fact>
        Public Sub ReadsTheAppropriationsAndIndicesOfTheInflationTables()
            MakeCustomDatabase()
            ' The converter is pointed only at the folder, so every test must call
            ' MakeCustomDatabase first.
            Dim converter As New DatabaseConverter(mFolder, TriState.False)
            Dim sets As InflationSetCollection = converter.GetAppropriationSets()

            ' Only inflation table '1' has an appropriation, and the single set expected is that
            ' one. Table '2', which has no APPROP rows, is not among the sets.
            Assert.Equal(1, sets.Count)
            Dim navy = DirectCast(sets(0), AppropriationSet)
            Assert.Equal("Navy Indices 2010", navy.Name)
            Dim apn As Appropriation = navy.Appropriations(0)
            Assert.Equal(1506, apn.Code)
            Assert.Equal("APN", apn.Term)
            ' The expected value follows the raw column. The 2011 raw value is 1.025 and the 2010
            ' raw value is 1.0, so 100 * 1.025 / 1.0 = 102.5. The weighted values would give about
            ' 102.94 instead.
            Assert.Equal(102.5, apn.Inflate(100, 2010, 2011, InflationMethodEnum.ByToBy), 6)
        End Sub

        <Fact>
        Public Sub ReadsOnlyTheCerLibrariesAskedFor()
            MakeCustomDatabase()
            Dim converter As New DatabaseConverter(mFolder, TriState.False)
            ' Both libraries exist as CERLIB rows, but only the one named here comes back. Asking
            ' for the other name yields Nothing.
            Assert.Equal("USCM8 CERs", converter.GetMethodologyLibrary("USCM8 CERs").Libraries(0).Name)
            Assert.Null(converter.GetMethodologyLibrary("USAF CERs"))
        End Sub

        <Fact>
        Public Sub ReadsTheItemsOfTheExpansionSetsFromTheDatabase()
            MakeCustomDatabase()
            Dim converter As New DatabaseConverter(mFolder, TriState.False)
            ' Rows whose parentid is NEWFAA are gathered into the expansion set keyed by that
            ' value.
            Dim faa As ExpansionSet = converter.GetWbsLibrary().ExpansionSets.Item("NEWFAA")
            ' The expected order matches both the insertion order and wbsorder 1 then 2.
            Assert.Equal({"Air Vehicle", "Training"}, faa.Expansions.Cast(Of Expansion)().Select(Function(item) item.Description))
        End Sub

    End Class

End Namespace
