''' <summary>
''' Statuses a file can carry: new, modified, deleted or original.
''' </summary>
Public Enum FileStatusEnum
    NewFile
    Modified
    Deleted
    Original
End Enum
