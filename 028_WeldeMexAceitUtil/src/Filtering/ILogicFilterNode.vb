' A COM-visible interface that exposes child Nodes, an And, Or or Xor Operation, a read-only
' Invert flag, and Validate for one item.
Imports System.Runtime.InteropServices

Namespace Filtering
  <Guid("2C995AAD-129D-4E09-B539-F5A06852F57D"), ComVisible(True)> Public Interface ILogicFilterNode

    ReadOnly Property Nodes() As FilterNodeCollection

    Property Operation() As LogicOperationsEnum

    ReadOnly Property Invert() As Boolean

    Function Validate(ByVal Item As Object) As Boolean

  End Interface
End Namespace
