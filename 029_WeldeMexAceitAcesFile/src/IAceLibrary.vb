''' <summary>
''' Provides a COM visible shell for the AcesKernel library functionality.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)>
<System.Runtime.InteropServices.Guid("3A38C085-D20A-4C73-9286-288A3AB91975")>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAceLibrary
    ''' <summary>
    ''' The interface is declared dual, so COM callers can reach its members through either vtable
    ''' or IDispatch calls, and the fixed Guid keeps its COM identity stable.
    ''' </summary>
    ReadOnly Property TempFilePrefix As String
    Function Open(ByVal fileName As String, ByVal password As String) As AcesFile
    ''' <summary>
    ''' keepTempFiles defaults to False when a caller omits it.
    ''' </summary>
    Function Close(ByVal fileName As String, Optional ByVal keepTempFiles As Boolean = False) As Boolean
    Function FileOpened(ByVal fileName As String) As Boolean
    Function HasContentToRecover(ByVal fileName As String) As Boolean
    Function RecoverAndOpen(ByVal fileName As String) As AcesFile
    Sub RemoveTempFolders(ByVal forceRemove As Boolean)
    Sub RemoveKeepFlag(ByVal tempPath As String)

End Interface
