Imports System.Runtime.InteropServices

Namespace Filtering
  ''' <summary>
  ''' None is -1, so an unset field holds 0, which is MostRecent, not None.
  ''' </summary>
  <ComVisible(True)> Public Enum TemporalSelectionMethodEnum
    None = -1
    MostRecent = 0
    LeastRecent = 1
    ''' <summary>The name Librarian uses for MostRecent.</summary>
    Latest = MostRecent
  End Enum
End Namespace
