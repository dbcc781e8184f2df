' Read-only COM view of a collection of expansions, giving the item at an integer position and the
' number of items.
Option Strict On

Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Namespace Wbs
<ComVisible(True), _
 Guid("37EADC76-62B6-4936-BFBA-BF769BE46262"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IExpansionCollection

    ReadOnly Property Item(ByVal Index As Integer) As Expansion

    ReadOnly Property Count() As Integer

End Interface
End Namespace
