' Declares the handler signature for Modified events: a sender plus ModifiedEventArgs.
Namespace Events
  Public Delegate Sub ModifiedEventDelegate(ByVal sender As Object, ByVal e As ModifiedEventArgs)
End Namespace
