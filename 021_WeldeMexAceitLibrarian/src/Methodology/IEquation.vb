' COM dual interface for an equation that can be parsed from a string, rendered back to text, and
' cleared.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Namespace Methodology
<ComVisible(True), _
 Guid("4600D203-D332-412B-97D9-CB73FEB37F6C"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface IEquation
	Sub Parse(ByVal Equation As String)
	Shadows Function ToString() As String
	Sub Clear()
End Interface
End Namespace
