Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Progress


''' <summary>
''' Defines an object that broadcasts <see cref="ProgressionEventArgs"/>
'''   messages.
''' </summary>
Public Interface IBroadcastsProgress

#Region "Methods"
	'''<summary>
	'''Broadcasts a Progression message.
	'''</summary>
	'''<param name="state">ProgressStateEnum</param>
	Function UpdateProgress(state As ProgressStateEnum) As Boolean

	'''<summary>
	'''Broadcasts a Progression message.
	'''</summary>
	'''<param name="state">ProgressStateEnum</param>
	'''<param name="message">The message to be broadcast</param>
	Function UpdateProgress(state As ProgressStateEnum, message As String) As Boolean

	'''<summary>
	'''Broadcasts a Progression message.
	'''</summary>
	'''<param name="state">ProgressStateEnum</param>
	'''<param name="message">The message to be broadcast</param>
	'''<param name="total">The total number of bytes in the all of the
	'''   zip's source files.</param>
	'''<param name="processed">The total number of bytes processed so
	'''   far.</param>
	Function UpdateProgress(state As ProgressStateEnum, message As String, total As Long,
		processed As Long, percent As Decimal) As Boolean

	''' <summary>
	''' Lets the creator of a Formatter set a callback to be called when
	'''   the Formatter begins processing a file or deleting it.
	''' </summary>
	Sub ProgressionCallback(total As Long, processed As Long, percent As Decimal)

#End Region

End Interface
