' Carries the caller's argument array to a command handler, plus a Cancel flag the handler can set
' so that Run reports False. The parameterless constructor leaves Arguments as Nothing.
Option Compare Text

Namespace Macros
  Public Class CommandEventArgs
    Inherits EventArgs

    Private mArguments() As Object
    Private mCancel As Boolean

    Public Sub New()
    End Sub

    Public Sub New(ByVal arguments() As Object)
      mArguments = arguments
    End Sub

    Public ReadOnly Property Arguments() As Object()
      Get
        Return mArguments
      End Get
    End Property

    Public Property Cancel() As Boolean
      Get
        Return mCancel
      End Get
      Set(ByVal value As Boolean)
        mCancel = value
      End Set
    End Property
  End Class
End Namespace
