Imports System.Runtime.InteropServices

Namespace Environment
  ''' <summary>Default paths for ACEIT<sup>&reg;</sup> session. For more information, please see the Help: <c>/Getting_Started/Help_Navigator_and_Glossary/Using_the_ACEIT_Help_System/Contents/User_Defined_File_and_Folder_Locations.htm</c></summary>
  <ComVisible(True)> Public Enum FileLocationEnum
    ''' <remarks>The location where AceAnalyst and AceProTeam look for ACDB data files when preparing a datum within an ACT file.</remarks>
    AcdbDatapath

    ''' <remarks>The location of application path of where ACEIT and its caller are installed.</remarks>
    AppRoot

    ''' <remarks>A custom file location at which a user specified file path is directed.  Mark* classes utilize the ability to set the file location to custom, which resolves to a specific user specified path.</remarks>
    Custom

    ''' <summary>The location where the custom shared    database (CSDB) file is located.</summary>
    ''' <remarks>The location where the custom shared    database file (CSDB.acdb) is located.</remarks>
    CustomSharedDb

    ''' <summary>The location where the custom dictionary (custom.cdi) file is located.</summary>
    ''' <remarks>The location where the Custom Dictionary (Custom.cdi) file is located.</remarks>
    CustomDictionary

    ''' <summary>The location where system database files 
    ''' (factors.acdb, analogies.acdb, work.acdb, etc) are stored.</summary>
    Database

    ''' <summary>The location where the ACEIT Help file (.chm, txt, etc) are located.</summary>
    ''' <remarks>The location where the ACEIT help files are stored.</remarks>
    Help

    ''' <summary>The location where the pictures associated with each program are located.</summary>
    Images

    ''' <summary>The location where the user saves their session files by default.</summary>
    ''' <remarks>The location where the user saves their session files by default.</remarks>
    Sessions

    ''' <remarks>An internal file (FCStemplate.txt) used by a program for storing user preferences.  This location also stores the Con.Dat.Bak. file, which stores the most recently processed PRICE / SEER input file.</remarks>
    ''' <summary>The location where the system dictionary (general.cdi) 
    ''' file is located.</summary>
    SystemDictionary

    ''' <summary>The user specific settings files folder.</summary>
    ''' <remarks>The user specific settings files folder.  If not roaming, all settings files are saved as Enum.Keystone.UserAppData \ Enum.FileLocationEnum.UserSettings
    ''' If roaming, all settings files are saved as Enum.Keystone.System \ Enum.FileLocationEnum.UserSettings</remarks>
    UserSettings

    ''' <remarks>The location where the writer stores its configuration information. </remarks>
    ''' <summary>The location where the writer template directory is 
    ''' located. </summary>
    WriteFile


    ''' <summary>
    ''' The members from here on have no documentation but continue the implicit numbering: Template
    ''' is 12 and Office is 23. The enum is COM-visible, and GetFileLocation receives these values
    ''' as numbers. Reordering or inserting a member shifts every later value and silently sends
    ''' callers to the wrong location, so add new members only at the end.
    ''' </summary>
    Template
    LicenseAgreements
    Examples
    Libraries
    PlugIns
    UserTemplates
    UserLibraries
    SupportUrl
    UpdatesUrl
    UserQueries
    CommonRoot
    Office
    ''' <summary>The names Librarian uses for the library folders (same values).</summary>
    SystemLibrariesDirectory = Libraries
    UserLibrariesDirectory = UserLibraries
    CustomSharedLibraryDirectory = CustomSharedDb
  End Enum
End Namespace
