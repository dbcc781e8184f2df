Imports System.Runtime.InteropServices

Namespace Broadcasting
  ''' <summary>
  ''' Powers of two combine with Or, for example Message Or Progress = 10.
  ''' </summary>
  <Flags(), ComVisible(True)> Public Enum BroadcastTypeFlags
    Heartbeat = 1
    Message = 2
    Modify = 4
    ''' <summary>The names sources use for Modify: a source's data changed.</summary>
    Modification = Modify
    SourceModified = Modify
    Progress = 8
  End Enum
End Namespace
