' Declares the handler signature for command events: a sender plus CommandEventArgs.
Namespace Macros
  Public Delegate Sub CommandEventHandler(ByVal sender As Object, ByVal e As CommandEventArgs)
End Namespace
