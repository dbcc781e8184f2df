' A COM-visible dual interface that exposes a single readable and writable Password string.
Imports System.Runtime.InteropServices

Namespace Cryptography
  <ComVisible(True), Guid("A9881EA3-0F7D-4341-AFCC-0E7CAB990888"), InterfaceType(ComInterfaceType.InterfaceIsDual)> _
  Public Interface IPasswordKey

    Property Password() As String

  End Interface
End Namespace
