' Enumerates hierarchy traversal orders: pre-, post-, in- and depth order.
Namespace Collections
  Public Enum HierarchicalPatternEnum
    PreOrder = 0
    PostOrder = 1
    InOrder = 2
    DepthOrder = 3
  End Enum
End Namespace
