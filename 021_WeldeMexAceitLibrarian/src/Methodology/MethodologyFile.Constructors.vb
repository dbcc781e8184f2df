Imports WeldeMex.Aceit.Util.Events

Namespace Methodology
	''' <summary>The CERs of a methodology library, and how the file is made or copied.</summary>
	Partial Public Class MethodologyFile

		Private mCers As New CerCollection

		Public Sub New(ByVal library As Library)
			mLibrary = library
			mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mCers)
		End Sub

		''' <summary>A copy of methodologyFile's CERs, belonging to library.</summary>
		Public Sub New(ByVal methodologyFile As MethodologyFile, ByVal library As Library)
			Me.New(library)
			Copy(methodologyFile)
		End Sub

	End Class
End Namespace
