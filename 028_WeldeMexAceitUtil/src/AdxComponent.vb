' Represents an Add-in Express based Office add-in as a COM component and registers or unregisters
' it by running the external registrator executable. The constructor derives the file name,
' internal name, ProgId and description from the display name and the assembly version. Register
' finds the registrator through GetSearchPaths, runs it and reads the outcome from the registrator
' log. IsOfficeRunning and KillProcess use the host list to find running host applications and, if
' the user agrees, close them. Option Compare Text makes the = and <> string tests here
' case-insensitive.
Option Compare Text

Public Class AdxComponent
	Inherits ComComponent
	Public Shared ReadOnly RegistratorExecutable As String = "adxregistrator.exe"
	Public Shared ReadOnly LogPath As String = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal), "Add-in Express")
	Public Shared ReadOnly LoaderLog As LogInfo = New LogInfo(IO.Path.Combine(LogPath, "adxloader.log"))
	Public Shared ReadOnly RegistratorLog As LogInfo = New LogInfo(IO.Path.Combine(LogPath, "adxregistrator.log"))

	''' <summary>
	''' 32 yields "adxloader.dll"; any other bitness is appended, so 64 yields "adxloader64.dll".
	''' </summary>
	Public Shared Function GetLoaderName(ByVal bitness As Integer) As String
		Return $"adxloader{ Strings.IIf(bitness = 32, String.Empty, bitness.ToString) }.dll"
	End Function
	''' <summary>
	''' After illegal characters are stripped, "$" becomes "S" and the text is proper-cased, which
	''' lowercases all but the first letter of each word: "my$tool" becomes "Mystool".
	''' </summary>
	Public Shared Function GetProperName(ByVal name As String) As String
		Return StrConv(Replace(Files.StripIllegalCharacters(name), "$", "S"), VbStrConv.ProperCase)
	End Function

	Private mInternalName As String
	Private mDescription As String
	Private mHosts() As OfficeApplication.InternalName
	Private mProgId As String
	Public Sub New(ByVal name As String, ParamArray hosts() As OfficeApplication.InternalName)
		MyBase.New($"{ GetProperName(name) }.AddIn.dll", name, True)
		mInternalName = GetProperName(name)
		mProgId = $"{ mInternalName }{ Strings.Strip(Runtime.GetAssemblyVersion(), New Char() {"."c}) }AddIn.AddinModule"
		mDescription = $"{ name } { Runtime.GetAssemblyVersion() } Office Addin"
		mHosts = hosts
	End Sub

	Public Overrides ReadOnly Property Type() As WeldeMex.Aceit.Util.Component.ComponentTypeEnum
		Get
			Return Component.ComponentTypeEnum.ADX
		End Get
	End Property
	Public Overrides ReadOnly Property ProgId() As String
		Get
			Return mProgId
		End Get
	End Property
	Public ReadOnly Property Description() As String
		Get
			Return mDescription
		End Get
	End Property
	Public ReadOnly Property Hosts() As OfficeApplication.InternalName()
		Get
			Return mHosts
		End Get
	End Property

	Public ReadOnly Property LoaderName() As String
		Get
			Return GetLoaderName(Bitness)
		End Get
	End Property

	Public Overrides Function Register(ByVal remove As Boolean, ByVal privilege As Component.PrivilegeEnum, ByRef message As String) As Component.StatusEnum
		' Deleted first so that the log read after Run can only come from this run.
		AdxComponent.RegistratorLog.Delete()
		If FullPath = String.Empty Then Return Component.StatusEnum.NoFile
		If IO.File.Exists(FullPath) = False Then
			Component.Log.Append("Component '{0}' not found", FullPath)
			Return Component.StatusEnum.NotFound
		End If

		Dim searchPath() As String = GetSearchPaths()
		Dim executable As String = Files.Find(RegistratorExecutable, searchPath)
		If executable = String.Empty Then
			Component.Log.Append("'{0}' not found in '{1}'", RegistratorExecutable, String.Join("', '", searchPath))
			Return Component.StatusEnum.NoRegistrar
		End If

		' Uninstalling with admin privilege builds ' /uninstall="<path>" /privileges=admin';
		' installing with any other privilege builds ' /install="<path>" /privileges=user'.
		Dim arguments As String = $" /{ Strings.IIf(remove, "un") }install=""{ FullPath }"" /privileges={ Strings.IIf(privilege = Component.PrivilegeEnum.Admin, "admin", "user") }"
		Dim result As Component.StatusEnum = Run(executable, arguments, privilege, message)
		' Statuses of -4 or below from Run are returned directly, without consulting the log.
		If result <= -4 Then
			Return result
		End If

		If AdxComponent.RegistratorLog.Exists = False Then
			Component.Log.Append("Registrator log not available")
			Return Component.StatusEnum.Unknown
		End If

		' The line from GetLine(-2), minus its first 14 characters, decides the result: "Success"
		' means success, "Error: " passes the rest back through message as a failure, and anything
		' else, including an empty line, gives Unknown.
		Dim status As String = Nothing, line As String = AdxComponent.RegistratorLog.GetLine(-2)
		If line <> String.Empty Then status = line.Substring(14)
		If Strings.StartsWith(status, "Success") Then
			Component.Log.Append("Registrator reports success")
			Return Component.StatusEnum.Success
		ElseIf Strings.StartsWith(status, "Error: ") Then
			message = Strings.TrimPrefix(status, "Error: ")
			Component.Log.Append(message)
			Return Component.StatusEnum.Failure
		Else
			Component.Log.Append(Strings.AutoSelect(status, "Registrator status could not be determined"))
			Return Component.StatusEnum.Unknown
		End If
	End Function

	Public Function GetSearchPaths() As String()
		Dim paths As List(Of String) = New List(Of String)
		' The application root comes first, and the local path is added only if it differs after
		' both pass through StripPathSeaprator, so the same folder is not searched twice.
		Dim path As String = Files.StripPathSeaprator(Environment.FileLocations.Path(Environment.FileLocationEnum.AppRoot))
		paths.Add(path)
		path = Files.StripPathSeaprator(Files.GetLocalPath)
		If Not paths.Contains(path) Then
			paths.Add(path)
		End If
		Return paths.ToArray
	End Function

	Private Function IsOfficeRunning(ByVal mayKill As Boolean) As Boolean
		' The titles and executables arrays follow mHosts index by index, so a match found in
		' executables selects the matching display name.
		Dim titles() As String = Convert.ToStringArray(mHosts, AddressOf OfficeApplication.GetDisplayName)
		Dim executables() As String = Convert.ToStringArray(mHosts, AddressOf OfficeApplication.GetExecutableName)
		Dim processes() As Process = Process.GetProcesses()
		For Each runningProcess As Process In processes
			' Process names have no extension, so ".exe" is appended before the case-insensitive
			' lookup.
			Dim i As Integer = Strings.FindCaseInsensitive(executables, $"{ runningProcess.ProcessName }.exe")
			If i >= 0 Then
				Dim title As String = titles(i)
				' Without mayKill, the first running host returns True; with it, a host counts
				' only if the user agrees to close it, and a declined prompt lets the scan
				' continue.
				If Not mayKill OrElse KillProcess(runningProcess, title) Then Return True
			End If
		Next
		Return False
	End Function

	''' <summary>
	''' Returns True only after the process is killed; a No answer falls through to the default
	''' False.
	''' </summary>
	Private Function KillProcess(ByVal targetProcess As Process, ByVal title As String) As Boolean
		Const PROMPT As String = "{0} must be closed before you can register one or more of your selected components, do you want us to close {0} for you? All unsaved changes will be lost."
		If MsgBox(String.Format(PROMPT, title), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, title) = MsgBoxResult.Yes Then
			targetProcess.Kill()
			Return True
		End If
	End Function
End Class
