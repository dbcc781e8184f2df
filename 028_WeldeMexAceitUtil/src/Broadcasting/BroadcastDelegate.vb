' Declares the callback signature that receives a sender and BroadcastArgs.
Namespace Broadcasting
  Public Delegate Sub BroadcastDelegate(ByVal sender As Object, ByVal e As BroadcastArgs)
End Namespace
