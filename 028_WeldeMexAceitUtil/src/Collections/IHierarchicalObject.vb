' Node contract for a tree: one parent plus sibling and child collections.
Namespace Collections
  Public Interface IHierarchicalObject

    ReadOnly Property Parent() As IHierarchicalObject

    ReadOnly Property Siblings() As IHierarchicalCollection

    ReadOnly Property Children() As IHierarchicalCollection

  End Interface
End Namespace
