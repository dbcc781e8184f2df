' A COM-visible dual filter node that matches items against Text using a TextualRelationshipEnum
' relationship, with case-insensitivity and Invert flags plus single-item Validate.
Imports System.Runtime.InteropServices

Namespace Filtering
  <ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("780C4E03-C3B4-49A6-8D9D-840D1D7830E2")> Public Interface ITextFilterNode

    Property Text() As String

    Property Relationship() As TextualRelationshipEnum

    Property CaseInsensitive() As Boolean

    Property Invert() As Boolean

    Function Validate(ByVal Item As Object) As Boolean

  End Interface
End Namespace
