' A COM-visible dual filter-node contract: Validate tests one item, Filter runs across an
' enumerable and returns a list, and Invert is a flag.
Imports System.Runtime.InteropServices

Namespace Filtering
  <InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("ECD3E215-E89D-46B1-B083-97CCB23AC0FD"), ComVisible(True)> Public Interface IFilterNodeBase

    Function Validate(ByVal Item As Object) As Boolean

    Function Filter(ByVal items As IEnumerable) As IList

    Property Invert() As Boolean

  End Interface
End Namespace
