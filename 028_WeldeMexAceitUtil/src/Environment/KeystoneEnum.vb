Imports System.Runtime.InteropServices

Namespace Environment
  ''' <summary>Keystone identifiers for special directories.</summary>
  <ComVisible(True)> Public Enum KeystoneEnum
    ''' <summary> %SystemRoot%\System32\ </summary>
    System

    ''' <summary>C:\Program Files</summary>
    ProgramFiles

    ''' <summary>%CommonProgramFiles%</summary>
    CommonProgramFiles

    ''' <summary>%UserProfile%\Application Data\</summary>
    UserAppData

    ''' <summary>%AllUsersProfile%\Application Data\</summary>
    SharedAppData

    ''' <summary>%USERPROFILE%\My Documents\</summary>
    MyDocuments

    ''' <summary>%UserProfile%\Application Data\WeldeMex\Aceit.NET\[version number]\</summary>
    AppRoot

    ''' <summary>%UserProfile%\Application Data\WeldeMex\</summary>
    AppDataRoot

    ''' <summary>[MyDocuments]\[First name] [Last name]\</summary>
    UserDataRoot

    ''' <summary>C:\inetpub\wwwroot\</summary>
    WebSiteRoot

    ''' <summary>%CommonProgramFiles%\..\Application Data\</summary>
    ProgramData

    ''' <summary>%ProgramData%\WeldeMex\ACEIT\[version number]\</summary>
    AppFilesRoot
  End Enum
End Namespace
