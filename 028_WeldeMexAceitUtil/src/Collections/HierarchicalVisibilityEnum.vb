' A COM-visible selector for which tree nodes count: all, leaves, branches or roots.
Imports System.Runtime.InteropServices

Namespace Collections
  <ComVisible(True)> Public Enum HierarchicalVisibilityEnum
    All = 0
    Leaves = 1
    Branches = 2
    Roots = 3
  End Enum
End Namespace
