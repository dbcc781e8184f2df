' A COM-visible dual filter node that relates an item to a DateTime using before, on or after,
' with an Invert flag and single-item Validate.
Imports System.Runtime.InteropServices

Namespace Filtering
  <Guid("ABCE832C-2FBB-410B-AB37-B43CB316F20F"), ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsDual)> Public Interface IDateTimeFilterNode

    Property DateTime() As Date

    Property Relationship() As TemporalRelationshipEnum

    Property Invert() As Boolean

    Function Validate(ByVal Item As Object) As Boolean

  End Interface
End Namespace
