#If Not _MyType = "Empty" Then

Imports WeldeMex.Aceit.Util.Progress

Namespace Broadcasting

	''' <summary>
	'''   Information specific to progress messages.
	''' </summary>
	<Serializable()> _
	Public Class ProgressBroadcastArgs
		Inherits BroadcastArgs

		''' <summary>
		'''   Message associated with the progress.
		''' </summary>
		Private mMessage As String

		''' <summary>
		'''   State of the progress indicator.
		''' </summary>
		Private mState As ProgressStateEnum

		''' <summary>
		'''   Number of items to process.
		''' </summary>
		Private mTotal As Long

		''' <summary>
		'''   Number of items processed.
		''' </summary>
		Private mProcessed As Long

		''' <summary>
		'''   Percent completed (colloquially speaking).
		''' </summary>
		Private mPercent As Decimal

		''' <summary>
		'''   Constructor.
		''' </summary>
		''' <param name="state">
		'''   State of the progress object.
		''' </param>
		''' <param name="message">
		'''   Most recent message posted to the progress indicator.
		''' </param>
		''' <param name="total">
		'''   Total number of units to process.
		''' </param>
		''' <param name="processed">
		'''   Number of units processed.
		''' </param>
		''' <param name="percent">
		'''   Percent processed.
		''' </param>
		Public Sub New(ByVal state As ProgressStateEnum, _
			ByVal message As String, ByVal total As Long, _
			ByVal processed As Long, ByVal percent As Decimal)

			' The type is always Progress, so listeners can branch on Type without checking the
			' class.
			MyBase.New(BroadcastTypeFlags.Progress)

			' Initialize privates.
			mMessage = message
			mState = state
			mTotal = total
			mProcessed = processed
			' The values are stored as given. Nothing checks processed against total, and percent
			' is not derived from them.
			mPercent = percent
		End Sub ' New

		''' <summary>
		'''   Message associated with the progress.
		''' </summary>
		''' <remarks>
		'''   This is read only because it does not make too much sense to
		'''   send it up through a remoting interface.
		''' </remarks>
		Public ReadOnly Property Message() As String
			Get
				' The message is set only in the constructor, and Nothing is kept as is.
				Return mMessage
			End Get
		End Property

		Public ReadOnly Property State() As ProgressStateEnum
			Get
				Return mState
			End Get
		End Property

		Public ReadOnly Property Total() As Long
			Get
				Return mTotal
			End Get
		End Property

		Public ReadOnly Property Processed() As Long
			Get
				Return mProcessed
			End Get
		End Property

		''' <summary>
		''' Percent is returned as passed, so the caller fixes its scale. No division by Total
		''' happens, so a Total of 0 is accepted.
		''' </summary>
		Public ReadOnly Property Percent() As Decimal
			Get
				Return mPercent
			End Get
		End Property

	End Class

End Namespace

#End If
