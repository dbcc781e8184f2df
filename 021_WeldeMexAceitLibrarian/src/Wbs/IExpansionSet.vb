' COM dual interface for a set of expansions, identified by a settable string Id, exposing its
' expansion collection and whether it was modified.
Option Strict On

Option Explicit On

Imports Microsoft.VisualBasic

Imports System.Runtime.InteropServices
Namespace Wbs
<ComVisible(True), _
 Guid("5C267A92-7554-4F9E-9B21-0227CFEC6C26"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
    Public Interface IExpansionSet

    Property Id() As String

    ReadOnly Property Expansions() As ExpansionCollection

    ReadOnly Property IsModified() As Boolean

End Interface
End Namespace
