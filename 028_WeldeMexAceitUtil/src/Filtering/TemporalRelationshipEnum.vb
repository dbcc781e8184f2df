' A COM-visible date relationship with sign-style values: Before -1, On 0, After 1.
Imports System.Runtime.InteropServices

Namespace Filtering
  <ComVisible(True)> Public Enum TemporalRelationshipEnum
    [On] = 0
    Before = -1
    After = 1
  End Enum
End Namespace
