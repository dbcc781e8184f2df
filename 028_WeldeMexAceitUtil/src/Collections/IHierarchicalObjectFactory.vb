' A factory contract that builds empty collections, lists every object, and resolves a node's
' parent or children, so tree structure can be looked up through the factory.
Namespace Collections
  Public Interface IHierarchicalObjectFactory

    Function CreateCollection() As IHierarchicalCollection

    Function GetAllObjects() As IHierarchicalCollection

    Function GetParentObject(ByVal child As IHierarchicalObject) As IHierarchicalObject

    Function GetChildObjects(ByVal parent As IHierarchicalObject) As IHierarchicalCollection

  End Interface
End Namespace
