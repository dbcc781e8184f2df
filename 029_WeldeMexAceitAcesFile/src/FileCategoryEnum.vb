''' <summary>
''' Categories of files, exposed to COM so COM clients can use these values.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Enum FileCategoryEnum
    SessionFiles
    Definitions
    Results
    AttachedFiles
    Plugins
End Enum
