' Declares a single Modified event that carries ModifiedEventArgs.
Namespace Events
  Public Interface IModificationEvents
    Event Modified(ByVal Sender As Object, ByVal e As ModifiedEventArgs)
  End Interface
End Namespace
