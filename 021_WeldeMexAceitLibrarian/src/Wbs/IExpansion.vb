' COM dual interface for one WBS expansion. It has read-write string properties for its
' description, definition keyword, identifiers, numbers, exec code, a single subject keyword and a
' single phase code, plus a read-only flag for whether it has been modified.
Option Strict On

Option Explicit On

Imports Microsoft.VisualBasic

Namespace Wbs
<System.Runtime.InteropServices.ComVisible(True), System.Runtime.InteropServices.GuidAttribute("CB69A72E-4F75-48FF-AEB4-6799CE702065"), System.Runtime.InteropServices.InterfaceTypeAttribute(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface IExpansion

  Property Description() As String

  Property DefinitionKeyword() As String

  Property UniqueId() As String

  Property AppropriationId() As String

  Property ExpansionId() As String

  Property ExecCode() As String

  Property WbsNumber() As String

  Property CesNumber() As String

  Property SubjectKeyword() As String

  Property PhaseCode() As String

  ReadOnly Property IsModified() As Boolean

End Interface
End Namespace
