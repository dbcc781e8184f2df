' A COM-visible dual interface for environment tasks: showing license and splash screens,
' resolving FileLocationEnum paths, checking requirements, initializing the user and creating
' folders. The optional parameters let COM callers omit arguments, such as the three-second splash
' duration.
Imports System.Runtime.InteropServices

Namespace Legacy
  <ComVisible(True), Guid("C243823B-19BB-4864-855C-0930BED25193"), InterfaceType(ComInterfaceType.InterfaceIsDual)> Public Interface IEnvironment

    Sub DisplayLicenseAgreement(ByVal licenseString As String)

    Function DisplaySplash(ByVal imageName As String, Optional ByVal imagePath As String = "", Optional ByVal durationInSeconds As Single = 3.0F) As Boolean

    ''' <summary>
    ''' showKeystones and aceitVersion default to False and empty, so most callers pass only the
    ''' location.
    ''' </summary>
    Function GetFileLocation(ByVal location As WeldeMex.Aceit.Util.Environment.FileLocationEnum, Optional ByVal showKeystones As Boolean = False, Optional ByVal aceitVersion As String = "") As String

    Function CheckMinimumRequirements(ByVal applicationId As Integer, Optional ByVal isSilent As Boolean = True) As String

    Sub InitializeUser()

    Function CreateFolder(ByVal folderPath As String) As Boolean

  End Interface
End Namespace
