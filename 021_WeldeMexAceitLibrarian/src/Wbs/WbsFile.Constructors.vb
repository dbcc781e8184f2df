Namespace Wbs
    ''' <summary>How a WBS file is made, empty for a library or as a copy.</summary>
    Partial Public Class WbsFile

        Public Sub New(ByVal library As Library)
            mLibrary = library
            mExpansions = New ExpansionCollection()
            mVariables = New VariableCollection()
            mPhases = New PhaseCollection()
            mSubjects = New SubjectCollection()
            mAggregatesTracker = New Util.Events.AggregatesTracker(Me, AddressOf OnModified, mExpansions, mVariables, mPhases, mSubjects)
        End Sub

        ''' <summary>A copy of wbsFile's contents, belonging to library.</summary>
        Public Sub New(ByVal wbsFile As WbsFile, ByVal library As Library)
            Me.New(library)
            Copy(wbsFile)
        End Sub

    End Class
End Namespace
