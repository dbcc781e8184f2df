' COM dual interface for expansion sets keyed by string Id, whose indexed Item can be both read
' and assigned.
Option Strict On

Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices


Namespace Wbs
<ComVisible(True), _
	Guid("BAB24745-72B0-4154-B5FF-47B403E9350D"), _
	InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IExpansionSetCollection

  Property Item(ByVal Id As String) As ExpansionSet

End Interface
End Namespace
