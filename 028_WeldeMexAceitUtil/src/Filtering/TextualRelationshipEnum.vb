' Sign-style comparisons from -1 to 1, then Contains, StartsWith and EndsWith at 2 to 4.
Imports System.Runtime.InteropServices

Namespace Filtering
  <ComVisible(True)> Public Enum TextualRelationshipEnum
    EqualTo = 0
    LessThan = -1
    GreaterThan = 1
    Contains = 2
    StartsWith = 3
    EndsWith = 4
  End Enum
End Namespace
