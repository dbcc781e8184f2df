''' <summary>
''' Implementers supply the button that opens help for them.
''' </summary>
Public Interface IHelpConsumer

  Function GetHelpButton() As Button

End Interface
