' A COM-visible dual filter node that relates items to Number, typed as Object, by less than,
' equal or greater than, with an Invert flag.
Imports System.Runtime.InteropServices

Namespace Filtering
  <ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("120D59F7-E876-4C78-933C-96FF0DB3E624")> Public Interface INumericFilterNode

    Property Number() As Object

    Property Relationship() As NumericRelationshipEnum

    Property Invert() As Boolean

    Function Validate(ByVal Item As Object) As Boolean

  End Interface
End Namespace
