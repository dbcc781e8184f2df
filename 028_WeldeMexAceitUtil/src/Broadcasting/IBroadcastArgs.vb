' A COM-visible dual interface that exposes a broadcast's BroadcastTypeFlags kind and its
' timestamp, both read-only.
Option Strict On
Imports System.Runtime.InteropServices

Namespace Broadcasting
  <ComVisible(True), Guid("7CD3DD04-7599-4748-ABF7-8510DBB1F849"), InterfaceType(ComInterfaceType.InterfaceIsDual)> _
  Public Interface IBroadcastArgs

    ReadOnly Property Type() As BroadcastTypeFlags

    ReadOnly Property Timestamp() As Date

  End Interface
End Namespace
