Imports WeldeMex.Aceit.Librarian
Imports WeldeMex.Aceit.Librarian.Inflation
Imports WeldeMex.Aceit.Librarian.Methodology
Imports WeldeMex.Aceit.Librarian.Wbs
Imports WeldeMex.Aceit.Util.Filtering

Namespace LibrarianSuite

    ' The librarian's filters pick CERs, variables and appropriations by what their providers read.
    Public Class FilterTests

        <Fact>
        Public Sub FiltersPickItemsByDescriptionFieldNameAndRevision()
            ' The CERs and the variable are built from XML with no owning library. The Fee
            ' attribute becomes the field that FieldFilter compares.
            Dim radar As New Cer(CType(Nothing, Library), "<cer-item description=""Radar cost"" equation=""A*W"" Fee=""0.1"" />")
            Dim sonar As New Cer(CType(Nothing, Library), "<cer-item description=""Sonar cost"" equation=""B*W"" Fee=""0.2"" />")
            Dim weight As New Variable(CType(Nothing, Library), "<variable name=""WT"" description=""Radar weight"" />")
            ' A plain string sits among the items, so the description filter is also shown
            ' matching text that is not a library item.
            Dim items As Object() = {radar, sonar, weight, "Radar by name"}

            ' The search term "radar" is lowercase, yet it matches "Radar cost", "Radar weight"
            ' and the string. With these arguments, case is ignored and the match is on the start
            ' of the text. "Sonar cost" fails the StartsWith test.
            Assert.Equal(New Object() {radar, weight, "Radar by name"}, New DescriptionFilter("radar", TextualRelationshipEnum.StartsWith, True).Filter(items).Cast(Of Object)().ToArray())
            ' Fee is compared as the text "0.2", which only the sonar CER carries.
            Assert.Equal(New Object() {sonar}, New FieldFilter(FieldIdEnum.Fee, "0.2").Filter(items).Cast(Of Object)().ToArray())
            ' Only the variable has a name, WT, that serves as its unique identifier.
            Assert.Equal(New Object() {weight}, New UniqueIdentifierFilter("WT").Filter(items).Cast(Of Object)().ToArray())

            Dim older As New Appropriation() With {.Code = 1, .Revision = New Date(2009, 5, 1)}
            Dim newer As New Appropriation() With {.Code = 2, .Revision = New Date(2011, 5, 1)}
            Dim asOf2010 As New RevisionFilter(New Date(2010, 1, 1), TemporalRelationshipEnum.After, True)
            ' One revision falls before the cut-off year and one after it. With these filter
            ' arguments, only the earlier appropriation passes.
            Assert.Equal(New Object() {older}, asOf2010.Filter(New Object() {older, newer}).Cast(Of Object)().ToArray())
        End Sub

    End Class

End Namespace
