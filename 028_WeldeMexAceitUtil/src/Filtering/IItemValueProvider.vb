' Contract that maps an arbitrary item to a single value object.
Namespace Filtering
  Public Interface IItemValueProvider

    Function GetValue(ByVal Item As Object) As Object

  End Interface
End Namespace
