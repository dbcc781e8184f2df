' COM dual interface exposing a methodology library's library collection and whether anything in
' it has been modified.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Namespace Methodology
<ComVisible(True), _
Guid("B09E5B87-F692-43B6-9082-6C7B5419ADF0"), _
InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IMethodologyLibrary

  ReadOnly Property Libraries() As LibraryCollection

  ReadOnly Property IsModified() As Boolean

End Interface
End Namespace
