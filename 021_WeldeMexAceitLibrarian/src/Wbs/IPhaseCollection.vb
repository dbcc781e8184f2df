' COM dual interface over a set of phases: the count, the description looked up by a code string,
' and a list of all codes.
Option Strict On

Option Explicit On

Imports Microsoft.VisualBasic

Imports System.Runtime.InteropServices
Namespace Wbs
<ComVisible(True), _
 Guid("498DDD7F-599C-4E87-999D-9D454AAE75AA"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IPhaseCollection

    ReadOnly Property Count() As Integer

    ReadOnly Property Description(ByVal Code As String) As String

    Function GetCodes() As System.Collections.IList

End Interface
End Namespace
