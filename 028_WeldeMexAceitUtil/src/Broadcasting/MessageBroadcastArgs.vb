#If Not _MyType = "Empty" Then

Namespace Broadcasting
	''' <summary>
	'''   Information specific to message broadcasts.
	''' </summary>
	<Serializable()> _
	Public Class MessageBroadcastArgs
		Inherits BroadcastArgs

		''' <summary>
		'''   The broadcast message.
		''' </summary>
		Private mMessage As String

		''' <summary>
		'''   Constructor.
		''' </summary>
		''' <param name="message">
		'''   Message text.
		''' </param>
		Public Sub New(ByVal message As String)
			' Initialize ancestor to message type.
			MyBase.New(BroadcastTypeFlags.Message)

			' Initialize message content.
			mMessage = message
		End Sub ' New

		''' <summary>
		'''   The broadcast message.
		''' </summary>
		''' <remarks>
		'''   This is read only because it does not make too much sense to
		'''   send it up through a remoting interface.
		''' </remarks>
		Public ReadOnly Property Message() As String
			Get
				' The type is always Message. A Nothing message is stored and returned unchanged.
				Return mMessage
			End Get
		End Property

	End Class

End Namespace

#End If
