' Declares the handler signature for progress events: a sender plus ProgressEventArgs.
Namespace Progress
  Public Delegate Sub ProgressEventDelegate(ByVal sender As Object, ByVal e As ProgressEventArgs)
End Namespace
