' A read-only indexed collection of hierarchical objects, with lookup by index and a position
' search.
Namespace Collections
  Public Interface IHierarchicalCollection
    Inherits ICollection

    Default ReadOnly Property Item(ByVal Index As Integer) As IHierarchicalObject

    Function IndexOf(ByVal Item As IHierarchicalObject) As Integer

  End Interface
End Namespace
