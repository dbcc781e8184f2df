' COM-visible boolean operators And, Or and Xor, numbered zero to two.
Imports System.Runtime.InteropServices

Namespace Filtering
  <ComVisible(True)> Public Enum LogicOperationsEnum
    [And] = 0
    [Or] = 1
    [Xor] = 2
  End Enum
End Namespace
