''' <summary>
''' Implementers supply the button that opens help for them and the help keyword.
''' </summary>
Public Interface IHelpConsumer

  Function GetHelpButton() As Button

  ReadOnly Property HelpKeyword() As String

End Interface
