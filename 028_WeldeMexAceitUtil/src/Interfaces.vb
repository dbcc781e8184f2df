' Builds a catalog of registrable components and registers or unregisters them by launching an
' external registrar. The abstract Component class holds one shared, statically built list of
' .NET, COM, ADX and MFC components, plus helpers that open registry keys in a chosen hive and
' view. Each subclass's Register checks that its file exists under FullPath, then calls the shared
' Run method. Run optionally elevates with the runas verb and maps the exit code to a StatusEnum.
' DotNetComponent locates regasm.exe under the .NET Framework install root read from the registry,
' while MfcApplication runs the executable itself. Option Compare Text makes string = comparisons
' in this file case-insensitive, which affects name lookup, file matching and the cancel-message
' check.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

'================================================================================
' Component
'================================================================================

'''<summary>
'''A generic component that can be registered with the system
'''</summary>
Public MustInherit Class Component
    ''' <summary>
    ''' Shared catalog filled once by the shared constructor; GetComponents and Find read from it.
    ''' </summary>
    Private Shared sComponents As List(Of Util.Component)

    ''' <summary>
    ''' Bitnesses to register for: {32, 64} on a 64-bit OS, otherwise only {32}.
    ''' </summary>
    Public Shared ReadOnly SupportedBitness As Integer()

    Shared Sub New()
        SupportedBitness = Generics.IIf(Runtime.Is64BitOperatingSystem, {32, 64}, {32})

        ' Log is created here, before the component list is built.
        Component.Log = New Util.Log(Util.Log.ModeEnum.Debug)

        sComponents = New List(Of Util.Component)

        ' The second argument is the component's Name, which Find matches against; several files
        ' can share one name, such as "ACE".
        For Each lComponentName In {"Aceit.Util.dll", "Aceit.Packager.dll", "Aceit.Librarian.dll", "Aceit.OfficeAddins.dll", "Aceit.AcesFile.dll"}
            sComponents.Add(New Util.DotNetComponent(lComponentName, "ACEIT"))
        Next lComponentName

        For Each lComponentName In {"CNormalize.dll", "EDI196.dll", "EDIWrapper.dll", "Inflation.dll"}
            sComponents.Add(New Util.ComComponent(lComponentName, "ACDB"))
        Next lComponentName

        'ACDB Excel Adx
        sComponents.Add(New Util.DotNetComponent("ACDBExcel.dll", "ACDB", True))

        'Special tools
        sComponents.Add(New Util.AdxComponent("POST", {OfficeApplication.InternalName.Excel, OfficeApplication.InternalName.Word}))
        sComponents.Add(New Util.AdxComponent("InflationUtility", {OfficeApplication.InternalName.Excel}))
        sComponents.Add(New Util.AdxComponent("CO$TAT", {OfficeApplication.InternalName.Excel}))
        sComponents.Add(New Util.AdxComponent("JACS", {OfficeApplication.InternalName.MSProject}))
        sComponents.Add(New Util.ComComponent("CostatEngine.dll", "CO$TAT"))

        sComponents.Add(New Util.MfcApplication("ACE.exe", "ACE"))
        sComponents.Add(New Util.ComComponent("Aceit.ShellExtension.dll", "ACE"))
        sComponents.Add(New Util.ComComponent("ACEWordEditor.dll", "ACE"))
        sComponents.Add(New Util.ComComponent("ACEdotnetpluginbridge.dll", "ACE", Util.Environment.FileLocationEnum.PlugIns))

        For Each lComponentName In {"Aceit.ChartPlugin.dll", "AuditToolPlugin.dll", "SxSWizard.dll", "ACEPlugin.dll"}
            sComponents.Add(New Util.DotNetComponent(lComponentName, "ACE", Util.Environment.FileLocationEnum.PlugIns))
        Next lComponentName

        For Each lComponentName In {"Excel", "MSProject", "NAFCOM", "SEER"}
            ' Builds file names from the plugin name, so "Excel" yields "ExcelPlugin.dll"
            ' registered under the name "Excel" in the PlugIns location.
            sComponents.Add(New Util.DotNetComponent($"{lComponentName}Plugin.dll", lComponentName, Util.Environment.FileLocationEnum.PlugIns))
        Next lComponentName

        sComponents.Add(New Util.DotNetComponent("PricePlugin2004.dll", "PRICE", Util.Environment.FileLocationEnum.PlugIns))
    End Sub

    Public Enum ComponentTypeEnum
        COM = 1
        dotNet = 2
        ADX = 3
        MFC = 4
        Office = 5
    End Enum

    ''' <summary>
    ''' Status returned from Register or Unregister
    ''' </summary>
    Public Enum StatusEnum
        ''' <summary>
        ''' Negative values are failures, zero means nothing to do, and positive values are
        ''' outcomes; Run returns Unknown when it does not wait for the registrar to finish.
        ''' </summary>
        NotPermitted = -5   'Insufficient privilege
        Failure = -4        'Something else went wrong
        NotFound = -3       'The component file was not found on this machine
        NoFile = -2         'No file is specified
        NoRegistrar = -1    'This machine is missing the tools needed to register the component (e.g. regasm.exe)
        NotApplicable = 0
        Unknown = 1
        Success = 2
    End Enum

    Public Enum PrivilegeEnum
        User = 1
        Admin = 2
    End Enum

    ''' <summary>
    ''' Get an array of all components
    ''' </summary>
    Public Shared Function GetComponents() As Component()
        Return sComponents.ToArray()
    End Function

    ''' <summary>
    ''' Returns the first catalog entry that is of type C and whose Name matches case-insensitively,
    ''' or Nothing if none does. Because DotNetComponent inherits ComComponent, Find(Of
    ''' ComComponent) can also return .NET entries.
    ''' </summary>
    Public Shared Function Find(Of C As Util.Component)(name As String) As C
        For Each lComponent In sComponents
            If TypeOf lComponent Is C AndAlso lComponent.Name = name Then
                Return lComponent
            End If
        Next lComponent
        Return Nothing
    End Function

    Public Shared Function GetRegistryView(bitness As Integer) As RegistryView
        ' Only 32 maps to the 32-bit view; any other number, including 0, gives the 64-bit view.
        Return Generics.IIf(Of RegistryView)(bitness = 32, RegistryView.Registry32, RegistryView.Registry64)
    End Function

    ''' <summary>
    ''' Opens a subkey of the given hive and view, returning Nothing when the hive or view is not a
    ''' defined enum value, when the key is missing, or on any exception. Failures are logged rather
    ''' than thrown. The caller owns the returned key and must close it, as GetFrameworkPath does.
    ''' </summary>
    Public Shared Function GetRegistryKey(path As String, writable As Boolean, hive As RegistryHive, view As RegistryView) As RegistryKey
        Log.Indent()
        Try
            Try
                If [Enum].IsDefined(hive) AndAlso [Enum].IsDefined(view) Then
                    Log.Append("Opening {3}\{2}\{0}{1}", path, Strings.IIf(writable, " for writing"), "HK" + Util.Enum.GetEnumAcronym(hive), view.ToString())
                    Dim lHive As RegistryKey = RegistryKey.OpenBaseKey(hive, view)
                    Dim lKey As RegistryKey = Environment.Registry.OpenSubKey(lHive, path, writable)
                    If lKey Is Nothing Then Log.AppendIndented("- Key not found")
                    Return lKey
                Else
                    Return Nothing
                End If
            Catch ex As Security.SecurityException
                Log.AppendIndented("- Security exception accessing key: {0}", ex.Message)
                Return Nothing
            Catch ex As Exception
                Log.AppendIndented("- Error accessing key: {0}", ex.Message)
                Return Nothing
            End Try
        Finally
            ' Unindent sits in Finally so the log indent stays balanced on every return path,
            ' including the early returns and exceptions above.
            Log.Unindent()
        End Try
    End Function


    ''' <summary>
    ''' The mapped classes path to use
    ''' </summary>
    Public Shared Function GetMappedClassesPath(hive As RegistryHive, ParamArray paths As String()) As String
        ' Under HKEY_CLASSES_ROOT the paths are used as given; for any other hive they are placed
        ' under SOFTWARE\CLASSES, so CLSID paths resolve under that hive's own classes branch.
        If hive = RegistryHive.ClassesRoot Then
            Return CombineRegistryPath(paths)
        Else
            Return CombineRegistryPath(Array.Combine(Of String)({"SOFTWARE", "CLASSES"}, paths))
        End If
    End Function

    Public Shared Function CombineRegistryPath(ParamArray paths As String()) As String
        Return Strings.AutoJoin("\", paths)
    End Function

    '******************************************************************************
    ' Class Members
    '******************************************************************************

    Public Shared Log As Util.Log

    ''' <summary>
    ''' When False, Run starts the registrar without waiting, and the result is Unknown unless the
    ''' process has already exited.
    ''' </summary>
    Public Shared WaitForRegistration As Boolean = True

    Private mName As String
    Private mFileName As String
    Private mFileLocation As Util.Environment.FileLocationEnum

    Public Sub New(fileName As String, name As String, isOfficeAddin As Boolean, fileLocation As Util.Environment.FileLocationEnum)
        mName = name
        mFileName = fileName
        mFileLocation = fileLocation
        IsOfficeAddin = isOfficeAddin
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public ReadOnly Property FullPath() As String
        Get
            ' The directory comes from the file location enum, so the same file name resolves to
            ' different folders for AppRoot and PlugIns.
            Return Path.Combine(Util.Environment.FileLocations.Path(Me.mFileLocation), Me.mFileName)
        End Get
    End Property

    Public ReadOnly Property FileName() As String
        Get
            Return Me.mFileName
        End Get
    End Property

    Public ReadOnly Property FileLocation() As Util.Environment.FileLocationEnum
        Get
            Return Me.mFileLocation
        End Get
    End Property

    Public ReadOnly Property Exists() As Boolean
        Get
            ' An empty FullPath counts as missing before the file system is checked.
            If Me.FullPath = String.Empty OrElse Not File.Exists(Me.FullPath) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Property Bitness As Integer = 32

    Public Property IsOfficeAddin As Boolean = False

    ''' <summary>
    ''' Runs a registrar and converts its result into a StatusEnum. Elevation is requested only when
    ''' Admin privilege is asked for and the current user is not already in the Administrators role.
    ''' </summary>
    Protected Function Run(registrar As String, parameters As String, privilege As PrivilegeEnum, ByRef message As String) As StatusEnum
        Component.Log.Append("Run {0}{1}", registrar, parameters)

        Dim lUserIdent As New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())
        Dim lIsAdmin As Boolean = lUserIdent.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)

        Dim RUNASADMIN As Boolean = privilege = Util.Component.PrivilegeEnum.Admin AndAlso Not lIsAdmin

        Dim lProcess As New Diagnostics.Process()
        With lProcess.StartInfo
            .FileName = registrar
            .Arguments = parameters
            .CreateNoWindow = True
            .Verb = Strings.IIf(RUNASADMIN, "runas", String.Empty)
            ' The runas verb only takes effect with shell execute, so shell execute is switched on
            ' exactly when elevation is needed.
            .UseShellExecute = RUNASADMIN

        End With
        Try
            lProcess.Start()
            If WaitForRegistration Then lProcess.WaitForExit()
            ' Reached without exiting only when WaitForRegistration is False, because ExitCode
            ' cannot be read from a running process.
            If Not lProcess.HasExited Then Return StatusEnum.Unknown

            Component.Log.Append("Process completed with exit code 0x{0:X}", lProcess.ExitCode)

            If lProcess.ExitCode = 0 Then
                Return StatusEnum.Success
            Else
                ' On a nonzero exit, message receives the exit code as a decimal string, while the
                ' log shows it in hex.
                message = lProcess.ExitCode
                Return StatusEnum.Failure
            End If

        Catch ex As Exception
            Component.Log.Append(ex.Message)
            ' A declined elevation prompt surfaces as an exception with this message; it is
            ' reported as NotPermitted instead of Failure.
            If ex.Message = "The operation was canceled by the user" Then
                Return StatusEnum.NotPermitted
            End If
            message = ex.Message
            Return StatusEnum.Failure
        Finally
            ' Disposal is in Finally, so the process handle is released on every return, including
            ' the early Unknown.
            lProcess.Dispose()
        End Try
    End Function

    Public MustOverride ReadOnly Property Type As ComponentTypeEnum

    Public MustOverride Function Register(remove As Boolean, privilege As PrivilegeEnum, ByRef message As String) As StatusEnum

End Class

'================================================================================
' DotNetComponent
'================================================================================

''' <summary>
''' A .NET component registered using regasm
''' </summary>
Public Class DotNetComponent
    Inherits ComComponent

    Public Shared ReadOnly RegAsmExecutable As String = "regasm.exe"

    Public Shared Function GetFrameworkKey(view As RegistryView) As RegistryKey
        Return Component.GetRegistryKey("SOFTWARE\Microsoft\.NETFramework", False, RegistryHive.LocalMachine, view)
    End Function

    ''' <summary>
    ''' The .Net framework registry key of this machine
    ''' </summary>
    Public Shared Function GetFrameworkPath(view As RegistryView, version As Version) As String
        ' Static locals cache one resolved path per registry view for the most recent version. A
        ' different version clears the cache, and lookups that fail are not cached, so they are
        ' retried on the next call.
        Static sFrameworksRoot As Version
        Static sFrameworksPaths As New Dictionary(Of RegistryView, String)
        If Not sFrameworksRoot = version Then
            sFrameworksRoot = version
            sFrameworksPaths.Clear()
        ElseIf sFrameworksPaths.ContainsKey(view) Then
            Return sFrameworksPaths(view)
        End If
        Dim lRegistryKey As RegistryKey = Nothing
        Try
            lRegistryKey = GetFrameworkKey(view)
            If Not lRegistryKey Is Nothing Then
                Dim lInstallRoot As Object = lRegistryKey.GetValue("InstallRoot")
                If TypeOf lInstallRoot Is String Then
                    Dim lPath As String = CStr(lInstallRoot)
                    ' Example: a version of 4.0.30319.42000 gives "v4.0.30319", because
                    ' MajorRevision is the high 16 bits of the revision, which is 0 here. With no
                    ' version, the bare install root is used.
                    If Not version Is Nothing Then lPath = IO.Path.Combine(lPath, $"v{version.Major}.{version.MajorRevision}.{version.Build}")
                    sFrameworksPaths(view) = lPath
                    Return lPath
                End If
            End If
        Catch ex As Exception
            'no worries
        Finally
            ' The key from GetFrameworkKey is closed here whether the lookup succeeded, failed or
            ' threw.
            If Not lRegistryKey Is Nothing Then lRegistryKey.Close()
        End Try
        Return Nothing
    End Function

    Public Sub New(fileName As String, name As String)
        MyBase.New(fileName, name)
    End Sub

    Public Sub New(fileName As String, name As String, isOfficeAddin As Boolean)
        MyBase.New(fileName, name, isOfficeAddin)
    End Sub

    Public Sub New(fileName As String, name As String, fileLocation As Util.Environment.FileLocationEnum)
        MyBase.New(fileName, name, fileLocation)
    End Sub

    Public Overrides ReadOnly Property Type As ComponentTypeEnum
        Get
            Return ComponentTypeEnum.dotNet
        End Get
    End Property

    ''' <summary>
    ''' Checks that the file exists, finds regasm under the framework folder for this component's
    ''' registry view, and builds its command line. Example: with codebase and remove both set and
    ''' no extra parameters, the arguments are ` /silent /nologo /codebase /unregister
    ''' "&lt;FullPath&gt;"`.
    ''' </summary>
    Private Overloads Function Register(
        remove As Boolean,
        privilege As PrivilegeEnum,
        codebase As Boolean,
        additionalParameters As String,
        ByRef message As String
    ) As StatusEnum
        If Me.FullPath = String.Empty Then Return StatusEnum.NoFile
        If Not File.Exists(Me.FullPath) Then
            Component.Log.Append("Component '{0}' not found", Me.FullPath)
            Return StatusEnum.NotFound
        End If

        ' The running runtime's version selects the framework folder, so regasm comes from the
        ' same framework version this program runs on.
        Dim lFrameworkPath As String = DotNetComponent.GetFrameworkPath(Me.RegistryView, System.Environment.Version)
        Dim lRegAsm As String = FindFile(lFrameworkPath, DotNetComponent.RegAsmExecutable)
        ' Also covers a framework path of Nothing, since FindFile returns an empty string when the
        ' directory does not exist.
        If lRegAsm = String.Empty Then
            Component.Log.Append("{0} not found in '{1}' or its subdirectories", DotNetComponent.RegAsmExecutable, lFrameworkPath)
            Return StatusEnum.NoRegistrar
        End If

        ' Extra parameters are trimmed and, when any remain, separated from the preceding switches
        ' by a space.
        additionalParameters = Trim(additionalParameters)
        If additionalParameters <> String.Empty Then additionalParameters = " " & additionalParameters

        Dim lParameters As String = String.Format(" /silent /nologo{2}{3}{1} ""{0}""", Me.FullPath, additionalParameters, Strings.IIf(codebase, " /codebase"), Strings.IIf(remove, " /unregister"))
        Return Run(lRegAsm, lParameters, privilege, True, message)
    End Function

    Public Overrides Function Register(
        remove As Boolean,
        privilege As PrivilegeEnum,
        ByRef message As String
    ) As StatusEnum
        ' The public overload always registers with /codebase and no extra parameters.
        Return Register(remove, privilege, True, Nothing, message)
    End Function

    ''' <summary>
    ''' Searches searchPath and all its subdirectories and returns the first file whose name matches
    ''' exactly, case-insensitively. It returns an empty string when the directory is absent or
    ''' nothing matches.
    ''' </summary>
    Private Function FindFile(searchPath As String, fileName As String) As String
        If Not Directory.Exists(searchPath) Then Return String.Empty
        For Each lFile As String In Directory.GetFiles(searchPath, fileName, SearchOption.AllDirectories)
            ' The pattern search can return files whose names only loosely match the pattern, so
            ' each result's name is compared exactly before it is accepted.
            If Path.GetFileName(lFile) = fileName Then Return lFile
        Next lFile
        Return String.Empty
    End Function


End Class

'================================================================================
' MfcApplication
'================================================================================

''' <summary>
''' A .exe MFC application that can register itself
''' </summary>
Public Class MfcApplication
    Inherits Util.Component

    Public Sub New(fileName As String, name As String)
        ' Defaults to the AppRoot location and is never marked as an Office add-in.
        MyBase.New(fileName, name, False, Util.Environment.FileLocationEnum.AppRoot)
    End Sub

    Public Sub New(fileName As String, name As String, fileLocation As Util.Environment.FileLocationEnum)
        MyBase.New(fileName, name, False, fileLocation)
    End Sub

    Public Overrides ReadOnly Property Type As ComponentTypeEnum
        Get
            Return ComponentTypeEnum.MFC
        End Get
    End Property

    Public Overrides Function Register(remove As Boolean, privilege As PrivilegeEnum, ByRef message As String) As StatusEnum
        If Me.FullPath = String.Empty Then Return StatusEnum.NoFile
        If Not File.Exists(Me.FullPath) Then
            Component.Log.Append("Component '{0}' not found", Me.FullPath)
            Return StatusEnum.NotFound
        End If

        ' The executable registers itself: remove selects " /unregserver", otherwise " /regserver"
        ' is passed. It goes through the same Run, so elevation and exit-code handling match the
        ' other components.
        Return Run(Me.FullPath, String.Format(" /{0}regserver", Strings.IIf(remove, "un")), privilege, message)
    End Function

End Class
