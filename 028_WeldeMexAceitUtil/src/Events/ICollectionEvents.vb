' Declares paired before and after events for adding and removing items; the before events carry
' CancelEventArgs, so a handler can set Cancel.
Imports System.ComponentModel

Namespace Events
  Public Interface ICollectionEvents

#Region " Events "
    Event Adding(ByVal Sender As Object, ByVal e As CancelEventArgs)
    Event Added(ByVal Sender As Object, ByVal e As CollectionEventArgs)
    Event Removing(ByVal Sender As Object, ByVal e As CancelEventArgs)
    Event Removed(ByVal Sender As Object, ByVal e As CollectionEventArgs)
#End Region

  End Interface
End Namespace
