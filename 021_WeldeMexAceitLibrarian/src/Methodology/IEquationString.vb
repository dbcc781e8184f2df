' Exposes an equation as one read-write string; Cer maps it to Parse and ToString.
Option Strict On
Option Explicit On

Namespace Methodology
Public Interface IEquationString
	Property Value() As String
End Interface
End Namespace
