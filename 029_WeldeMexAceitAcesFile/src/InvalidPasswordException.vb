''' <summary>
''' Plain Exception subclass whose only constructor takes a message.
''' </summary>
Public Class InvalidPasswordException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
