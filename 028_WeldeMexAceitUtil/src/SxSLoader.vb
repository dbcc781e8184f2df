' Loads side-by-side assemblies that the runtime failed to resolve, by hooking
' AppDomain.AssemblyResolve. Attach fills a shared module-level list. On a failed load,
' OnResolveAssembly takes the first entry whose LinkName occurs in the requested name, picks
' Path32 or Path64 by process bitness, and resolves that path under Files.GetLocalPath, falling
' back to the bare file name there. Attach must run before the failing load, and logging is
' optional.
Option Compare Text

Imports System.IO
Imports System.Reflection

Public Module SxSLoader
  Private Const LOG_FILE_NAME As String = "SxSLog.txt"
  ''' <summary>
  ''' {1} is the time, {0} the message and {2} the line break.
  ''' </summary>
  Private Const LOG_FORMAT As String = "{1} : {0}{2}"
  Private Const LOG_HOOK_SUCCESSFUL As String = vbCrLf & "AssemblyResoution hooked."
  Private Const LOG_HOOK_UNSUCCESSFUL As String = vbCrLf & "AssemblyResoution could not be hooked!"
  Private Const LOG_RESOLVE_ENTER As String = ".net failed to resolve ""{0}"""
  Private Const LOG_MATCH As String = "Match found ""{0}"""
  Private Const LOG_NOMATCH As String = "SxS loader is not listening for that assembly"
  Private Const LOG_32BITMODE As String = "32 bit mode"
  Private Const LOG_64BITMODE As String = "64 bit mode"
  Private Const LOG_ASSEMBLY_NOTFOUND As String = "Could not find assembly ""{0}"""
  Private Const LOG_UNEVALUATED_ASSEMBLY_PATH As String = "Unevaluated path ""{0}"""
  Private Const LOG_LOADING As String = "Loading ""{0}"""
  Private Const LOG_LOADING_SUCCESS As String = "Load success"
  Private Const LOG_LOADING_FAILURE As String = "Load failure, ""{0}"""

  Private mLibraries As New List(Of SxSAssembly)
  ''' <summary>
  ''' Each Attach call overwrites this, so the latest setting governs all later logging.
  ''' </summary>
  Private mLog As Boolean = False

  Private ReadOnly Property BasePath() As String
    Get
      Return Files.GetLocalPath()
    End Get
  End Property

  Public Sub Attach(ByVal useLog As Boolean, ByVal ParamArray libraries() As SxSAssembly)
    mLog = useLog
    ' An empty list marks the first registration, so later calls only append entries instead of
    ' hooking again.
    If mLibraries.Count = 0 Then
      Try
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnResolveAssembly
        Log(LOG_HOOK_SUCCESSFUL)
        If IntPtr.Size = 8 Then
          Log(LOG_64BITMODE)
        Else
          Log(LOG_32BITMODE)
        End If
      Catch ex As Exception
        Log(LOG_HOOK_UNSUCCESSFUL)
      End Try
    End If

    ' Order matters, because resolution takes the first matching entry.
    mLibraries.AddRange(libraries)
  End Sub

  Private Function OnResolveAssembly(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
    Dim match As SxSAssembly
    Dim assemblyPath As String
    Dim fullPath As String

    Log(LOG_RESOLVE_ENTER, e.Name)

    If mLibraries IsNot Nothing Then
      For Each library As SxSAssembly In mLibraries
        ' String.Contains is an ordinal substring test, unaffected by Option Compare Text.
        If e.Name.Contains(library.LinkName) Then
          match = library
          Log(LOG_MATCH, match.LinkName)
          Exit For
        End If
      Next
    End If

    ' With no match, the structure keeps its default and LinkName is Nothing, which VB string
    ' equality treats as empty. Returning Nothing leaves the failure to the runtime.
    If match.LinkName = String.Empty Then
      Log(LOG_NOMATCH)
      Return Nothing
    End If

    assemblyPath = match.Path32
    If IntPtr.Size = 8 Then
      assemblyPath = match.Path64
      Log(LOG_64BITMODE)
    Else
      Log(LOG_32BITMODE)
    End If

    Log(LOG_UNEVALUATED_ASSEMBLY_PATH, assemblyPath)

    fullPath = Path.Combine(BasePath, assemblyPath)

    If Not File.Exists(fullPath) Then
      ' Example: a missing base\x64\Lib.dll falls back to base\Lib.dll.
      Dim localPath As String = Path.Combine(BasePath, Path.GetFileName(assemblyPath))
      If File.Exists(localPath) Then
        fullPath = localPath
      Else
        Log(LOG_ASSEMBLY_NOTFOUND, fullPath)
        Return Nothing
      End If
    End If

    Log(LOG_LOADING, fullPath)

    Try
      ' Load errors are caught and logged, and the handler returns Nothing instead of throwing.
      Dim loaded As Assembly = Assembly.LoadFrom(fullPath)
      Log(LOG_LOADING_SUCCESS)
      Return loaded
    Catch ex As Exception
      Log(LOG_LOADING_FAILURE, ex.ToString())
      Return Nothing
    End Try
  End Function

  Private Sub Log(ByVal text As String)
    If mLog Then
      ' The bare file name resolves against the current directory.
      File.AppendAllText(LOG_FILE_NAME, String.Format(LOG_FORMAT, text, Now, vbCrLf))
    End If
  End Sub

  Private Sub Log(ByVal text As String, ByVal ParamArray parameters() As Object)
    If mLog Then
      File.AppendAllText(LOG_FILE_NAME, String.Format(LOG_FORMAT, String.Format(text, parameters), Now, vbCrLf))
    End If
  End Sub

  ''' <summary>
  ''' One registration: the substring to match and the 32- and 64-bit paths, which are combined with
  ''' the base path unless rooted.
  ''' </summary>
  Public Structure SxSAssembly
    Public LinkName As String
    Public Path32 As String
    Public Path64 As String

    Public Sub New(ByVal linkName As String, ByVal path32 As String, ByVal path64 As String)
      Me.LinkName = linkName
      Me.Path32 = path32
      Me.Path64 = path64
    End Sub
  End Structure
End Module
