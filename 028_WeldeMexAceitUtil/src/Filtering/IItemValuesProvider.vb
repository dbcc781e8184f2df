' Contract that maps an arbitrary item to a collection of values.
Namespace Filtering
  Public Interface IItemValuesProvider

    Function GetValues(ByVal Item As Object) As ICollection

  End Interface
End Namespace
