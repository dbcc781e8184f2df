Imports System.Runtime.InteropServices

''' <summary>
''' True is -1 to match VB's integer value of True.
''' </summary>
<ComVisible(True)> Public Enum TriState
  [True] = -1
  [False] = 0
  [Default] = 1
  ''' <summary>The name Workspace and Librarian use for Default.</summary>
  UseDefault = [Default]
  ''' <summary>The name Librarian uses for a value not known (Default).</summary>
  Null = [Default]
End Enum
