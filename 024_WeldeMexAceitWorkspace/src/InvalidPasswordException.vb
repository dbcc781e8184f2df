''' <summary>
''' Raised as a user exception, so its message is meant to be shown to the user exactly as
''' written.
''' </summary>
Public Class InvalidPasswordException
	Inherits Util.UserException

#Region "Constructors"
	''' <summary>
	''' Default constructor.
	''' </summary>
	''' <param name="message">Recommended message text for display.</param>
	''' <remarks>Recommended message text is provided when "throwing" the an
	'''   exception. It is expected that it be displayed.</remarks>
	Public Sub New(ByVal message As String)
		MyBase.New(message)
	End Sub

#End Region 'Constructors

End Class
