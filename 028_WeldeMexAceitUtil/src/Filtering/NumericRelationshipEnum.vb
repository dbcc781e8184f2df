' A COM-visible numeric comparison with sign-style values: less -1, equal 0, greater 1.
Imports System.Runtime.InteropServices

Namespace Filtering
  <ComVisible(True)> Public Enum NumericRelationshipEnum
    EqualTo = 0
    LessThan = -1
    GreaterThan = 1
  End Enum
End Namespace
