<System.Runtime.InteropServices.ComVisible(True)> _
Public Enum ProtectionLevelEnum
    ''' <summary>
    ''' Full control over all contents of the file
    ''' </summary>
    None

    ''' <summary>
    ''' Prevents deleting, adding, or renaming files in the file
    ''' Root .what_if files (e.g. ScheduleRisk.what_if) cannot be modified, other root .what_if files still can
    ''' </summary>
    LockWhatifCase

    ''' <summary>
    ''' Everything except modifying file contents of folders
    ''' </summary>
    ReadFileOnly

    ''' <summary>
    ''' Only modify file contents in results folders
    ''' </summary>
    ResultsOnly

    ''' <summary>
    ''' Password protection for ReadFileOnly
    ''' </summary>
    UserPassword

End Enum

''' <summary>
''' Status of last attempt at ModifyProtection
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
Public Enum ModifyProtectionStatusEnum
    ''' <summary>
    ''' Modify successfully completed
    ''' </summary>
    Success

    ''' <summary>
    ''' Modify protection did not take effect
    ''' </summary>
    Failed

    ''' <summary>
    ''' Modify protection took effect but some files couldn't be updated
    ''' </summary>
    FailedWithPartialUpdate

End Enum

''' <summary>
''' Provides a COM visible shell for the AcesKernel library functionality.
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> <System.Runtime.InteropServices.Guid("CBF6ECE2-6DC4-4E34-98E2-B682BDE3790E")>
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)>
Public Interface IAcesFile

    ReadOnly Property FileList() As String()
    ReadOnly Property SourceFilePath() As String
    ReadOnly Property TempFileFolder() As String
    ReadOnly Property IsEncrypted() As Boolean
    Property ProtectionLevel() As ProtectionLevelEnum
    Property Password() As String
    Function GetFileListByType(ByVal fileType As FileCategoryEnum) As String()
    Function Save() As Boolean
    Function SaveAs(ByVal saveAsPath As String, Optional ByVal isAutoSave As Boolean = False) As Boolean
    Function GetData(ByVal fileName As String) As Byte()
    Function SetData(ByVal fileName As String, ByVal bytes() As Byte, ByVal fileCategory As FileCategoryEnum, Optional ByVal isAutoSave As Boolean = False) As Boolean
    Function AddFile(ByVal fileName As String, Optional ByVal fileCategory As FileCategoryEnum = FileCategoryEnum.AttachedFiles) As Boolean
    Function DeleteFile(ByVal fileName As String) As Boolean
    Function RenameFile(ByVal origFileName As String, ByVal newFileName As String) As Boolean
    Function ModifyProtection(ByVal level As ProtectionLevelEnum, ByVal password As String) As ModifyProtectionStatusEnum

    ''' <summary>
    ''' Use this to flag an ACES file to be kept from automatic removal of temporary files
    ''' </summary>
    ''' <remarks>This will create a file in this file's temporary file folder 
    ''' named 'Keep.txt' with the text in the reason parameter in it.  To remove the
    ''' file from being maintained without saving changes, save the file and close it.
    ''' If you wish to remove the flag from a different ACES file, use 
    ''' IACELibrary.RemoveKeepFlag with the temporary file path as a parameter.</remarks>
    ''' <param name="reason">Text desribing the reason to keep the file</param>
    Sub CreateKeepFlag(ByVal reason As String)
End Interface
