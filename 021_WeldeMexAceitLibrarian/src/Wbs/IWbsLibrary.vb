' COM dual interface for a WBS library, exposing its phases, subjects and expansions as
' collections along with a read-only flag for whether anything has been modified.
Option Strict On

Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Namespace Wbs
<ComVisible(True), _
	Guid("1E9A636C-A2D5-4B09-9011-FF64FE14C11C"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
 Public Interface IWbsLibrary

	 ReadOnly Property Phases() As WeldeMex.Aceit.Librarian.Wbs.PhaseCollection

	 ReadOnly Property Subjects() As WeldeMex.Aceit.Librarian.Wbs.SubjectCollection

	 ReadOnly Property Expansions() As ExpansionCollection

	 ReadOnly Property IsModified() As Boolean

End Interface
End Namespace
