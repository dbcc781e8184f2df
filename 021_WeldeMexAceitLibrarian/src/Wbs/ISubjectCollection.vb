' COM dual interface over a set of subjects: the count, the description looked up by a keyword
' string, and a list of all keywords.
Option Strict On

Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Namespace Wbs
<ComVisible(True), _
 Guid("2486A23E-9D2F-49FF-A555-D1A0695A5688"), _
 InterfaceType(ComInterfaceType.InterfaceIsDual)> _
Public Interface ISubjectCollection

    ReadOnly Property Count() As Integer

    ReadOnly Property Description(ByVal Keyword As String) As String

    Function GetKeywords() As System.Collections.IList

End Interface
End Namespace
