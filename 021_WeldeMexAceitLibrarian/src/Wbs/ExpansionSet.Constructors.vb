Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Workspace

Namespace Wbs
    ''' <summary>How an expansion set is made: empty, kept in a source under an id, or as a copy.</summary>
    Partial Public Class ExpansionSet

        Public Sub New()
            Initialize()
        End Sub

        Public Sub New(ByVal source As SourceBase, ByVal id As String, ByVal library As Library)
            MyBase.New(source)
            Initialize()
            mId = id
            mLibrary = library
            If library IsNot Nothing Then mIsSystem = library.IsSystem
        End Sub

        ''' <summary>A copy of expansionSet, belonging to library.</summary>
        Public Sub New(ByVal expansionSet As ExpansionSet, ByVal library As Library)
            Me.New()
            mLibrary = library
            Copy(expansionSet)
        End Sub

        Private Sub Initialize()
            mExpansions = New ExpansionCollection()
            mPropertiesTracker = New PropertiesTracker(Me, AddressOf OnModified)
            mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mExpansions)
        End Sub

    End Class
End Namespace
