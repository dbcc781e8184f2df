' Turns Xceed zip progress events into calls to a caller's callback. The constructor hooks one
' handler on its ZipEvents, chosen by the flags, and the caller hands Events to the zip operation.
' Each event updates the counts and calls back only when the percent changes.
Imports Xceed.FileSystem
Imports Xceed.Zip


Friend Class ProgressCatcher
	Implements IDisposable

	Shared Sub New()
		InitializeXceed()
	End Sub

	Public Sub New(ByVal flags As EventFlags, ByVal callback As ProgressionCallback)
		mCallback = callback

		mEvents = New ZipEvents()

		' Because of ElseIf, only BuildingZip is wired when both flags are set, and the callback
		' never fires when neither flag is set.
		If (flags And EventFlags.BuildingZip) <> 0 Then
			AddHandler mEvents.BuildingZipByteProgression, AddressOf OnBuildingZipByteProgression
		ElseIf (flags And EventFlags.ReadingZip) <> 0 Then
			AddHandler mEvents.ReadingZipItemProgression, AddressOf OnReadingZipItemProgression
		End If
	End Sub

#Region "Properties"
	Public ReadOnly Property Events() As ZipEvents
		Get
			Return mEvents
		End Get
	End Property

#End Region

#Region "Methods"
	<Flags()> Public Enum EventFlags
		ReadingZip = 1
		BuildingZip = 2
	End Enum

	Public Delegate Sub ProgressionCallback(ByVal total As Long, ByVal processed As Long, percent As Decimal)

	Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	Private Sub OnBuildingZipByteProgression(ByVal sender As Object, ByVal e As Xceed.FileSystem.ByteProgressionEventArgs)
		Try
			' The total is read once, on the first event, and every later callback reports that
			' same total.
			If Not mIsInitialized Then
				mIsInitialized = True
				mTotal = e.AllFilesBytes.Total
			End If

			mProcessed = e.AllFilesBytes.Processed
			' mPercent starts at 0, so events at 0 percent send nothing and the first callback
			' comes when the percent reaches 1. A run of events within one percent produces a
			' single callback.
			If mPercent <> e.AllFilesBytes.Percent Then
				mPercent = e.AllFilesBytes.Percent
				mCallback.Invoke(mTotal, e.AllFilesBytes.Processed, mPercent)
			End If
		Catch ex As Exception
			' Any exception from the event data or the callback is dropped here and does not reach
			' the code raising the event.
			Exit Try
		End Try
	End Sub

	Private Sub OnReadingZipItemProgression(ByVal sender As Object, ByVal e As Xceed.FileSystem.ItemProgressionEventArgs)
		Try
			If Not mIsInitialized Then
				mIsInitialized = True
				mTotal = e.AllItems.Total
			End If

			mProcessed = e.AllItems.Processed
			If mPercent <> e.AllItems.Percent Then
				mPercent = e.AllItems.Percent
				mCallback.Invoke(mTotal, e.AllItems.Processed, mPercent)
			End If
		Catch ex As Exception
			Exit Try
		End Try
	End Sub

	Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
	End Sub

#End Region

#Region "Members"
	Private mCallback As ProgressionCallback
	Private mEvents As ZipEvents = New ZipEvents()
	Private mIsInitialized As Boolean
	Private mTotal As Long
	Private mProcessed As Long
	Private mPercent As Byte
#End Region

End Class
