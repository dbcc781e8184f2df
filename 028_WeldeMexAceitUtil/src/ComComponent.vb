Option Compare Text

Imports System.Runtime.InteropServices.ComTypes
Imports Microsoft.Win32
Imports WeldeMex.Aceit.Util.Com
Imports WeldeMex.Aceit.Util.Environment

''' <summary>
''' A COM server file registered through regsvr32, whose ProgId is derived from a .NET type's
''' namespace and name.
''' </summary>
Public Class ComComponent
    Inherits Component

#Region "Constants"
    'member constants
    Public Shared ReadOnly RegSvrExecutable As String = "regsvr32.exe" 'Even in MS docs the exe is consistently reference with lowercases
#End Region

#Region "Class Variables"
    Protected mBaseNamespace As String
    Protected mTypeName As String
    Protected mClassName As String
#End Region

#Region "Static Methods"
#Region "Namespace, ProgId and ClassId Methods"
    Public Shared Function GetNamespace(ByVal type As System.Type, ByVal rootNamespace As String) As String
        'resolve the origin namespace in the implementing type relative to the assembly namespace as such:
        '   example 1:  type.Namespace = WeldeMex.Aceit.Util.ComComponent, mRootNamespace = WeldeMex.Aceit, namespace = Util.ComComponent
        '   example 2:  type.Namespace = WeldeMex.Aceit.Util.ComComponent, mRootNamespace = WeldeMex, namespace = Aceit.Util.ComComponent
        '   example 3:  type.Namespace = WeldeMex.Aceit.Util.ComComponent, mRootNamespace = <none>, namespace = WeldeMex.Aceit.Util.ComComponent
        If rootNamespace <> String.Empty AndAlso type.Namespace.StartsWith(rootNamespace) AndAlso type.Namespace.Length > rootNamespace.Length Then
            ' Skips the separating dot unless rootNamespace already ends with one, e.g. "A.B.C"
            ' with root "A" or "A." gives "B.C".
            Return type.Namespace.Substring(rootNamespace.Length + Generics.IIf(rootNamespace.EndsWith("."), 0, 1))
        End If
        Return type.Namespace
    End Function

    Public Shared Function GetProgId(ByVal type As System.Type, ByVal rootNamespace As String) As String
        Return GetProgId(GetNamespace(type, rootNamespace), type.Name)
    End Function

    Public Shared Function GetProgId(ByVal typeName As String, ByVal className As String) As String
        Return String.Format("{0}.{1}", typeName, className)
    End Function

    Public Shared Function GetProgId(ByVal typeName As String, ByVal className As String, ByVal version As String) As String
        If version <> String.Empty Then
            ' An empty version gives the two-part ProgId, the same as the two-argument overload.
            Return String.Format("{0}.{1}.{2}", typeName, className, Strings.Strip(version, ".0"))
        End If
        Return String.Format("{0}.{1}", typeName, className)
    End Function

    ''' <summary>
    ''' Reads the default value of Classes\&lt;progId&gt;\CLSID; returns Nothing if the key is
    ''' missing, the value is not a string, or reading throws.
    ''' </summary>
    Public Shared Function GetGuid(ByVal progId As String, ByVal view As Microsoft.Win32.RegistryView, ByVal hive As RegistryHive) As String
        Dim guidKey As Microsoft.Win32.RegistryKey = Nothing
        'reference for CLSID mapped keys: https://msdn.microsoft.com/en-us/library/windows/desktop/ms724235(v=vs.85).aspx
        Try
            guidKey = GetRegistryKey(GetMappedClassesPath(hive, progId, "CLSID"), False, hive, view)
            If guidKey IsNot Nothing Then
                Dim value As Object = guidKey.GetValue(String.Empty)
                If TypeOf value Is String Then Return CStr(value)
            End If
        Catch ex As Exception
            'ignore exceptions reading this key, for whatever reason we won't find it
        Finally
            If guidKey IsNot Nothing Then guidKey.Close()
        End Try
    End Function

    ''' <summary>
    ''' Checks only for surrounding braces, not the GUID digits; DeleteClassKey uses it to tell a
    ''' class id from a ProgId.
    ''' </summary>
    Public Shared Function IsGuidFormat(ByVal value As String) As Boolean
        If value = String.Empty OrElse Not (value.StartsWith("{") AndAlso value.EndsWith("}")) Then Return False
        Return True
    End Function

    Public Shared Function DeleteClassKey(ByVal name As String, ByVal hive As RegistryHive, ByVal view As Microsoft.Win32.RegistryView) As Boolean
        Dim key As String = GetMappedClassesPath(hive)
        'delete the registry key for both the ClassId
        Dim classKey As Microsoft.Win32.RegistryKey = Nothing
        Try
            classKey = GetRegistryKey(key, True, hive, view)
            If classKey IsNot Nothing Then
                'delete both the packageId key and the classId key
                '   1. if <name> is the packageId, then get the classId, and then delete both the packageId key and the classId key
                '   2. if <name> is the classId, then get the packageId, and then delete both the packageId key and the classId key
                '       NOTE: the REG_SZ value at Classes\<packageId>\CLSID should always == <classId>
                '       NOTE: there should always be exactly one CLSIDs stored at <packageId>\CLSID (stale CLSIDs should be removed)
                Log.Indent()

                Dim packageId As String = Nothing
                Dim classGuid As String = Nothing

                ' A braced name is treated as a class id only, so no ProgId key is looked up or
                ' deleted.
                If IsGuidFormat(name) Then
                    classGuid = name
                Else
                    packageId = name
                    Dim typeKey As Microsoft.Win32.RegistryKey = Nothing
                    Try
                        ' OpenSubKey returns Nothing for a missing key, so GetValue throws and the
                        ' catch leaves classGuid Nothing; the package key itself is still deleted
                        ' below.
                        typeKey = classKey.OpenSubKey(CombineRegistryPath(packageId, "CLSID"), True)
                        Dim value As Object = typeKey.GetValue(String.Empty)
                        If TypeOf value Is String Then
                            classGuid = CStr(value)
                        End If
                    Catch ex As Exception
                        'ignore
                    Finally
                        If typeKey IsNot Nothing Then
                            typeKey.Close()
                            typeKey = Nothing
                        End If
                    End Try
                End If

                ' Under Option Compare Text, Nothing compares equal to String.Empty, so this also
                ' catches a name whose CLSID could not be read.
                If packageId = String.Empty AndAlso classGuid = String.Empty Then Return False

                Try
                    Log.Indent()
                    If packageId <> String.Empty Then
                        Log.Append("Deleting '{0}'", packageId)
                        ' DeleteSubKeyTree is told to throw when the key is missing, so an absent
                        ' package key skips the CLSID deletion and the method returns False; the
                        ' package key is always attempted first.
                        classKey.DeleteSubKeyTree(packageId, True)
                        Log.AppendIndented("+ Success")
                    End If
                    If classGuid <> String.Empty Then
                        Dim classIdSubkey As String = CombineRegistryPath("CLSID", classGuid)
                        Log.Append("Deleting '{0}'", classIdSubkey)
                        classKey.DeleteSubKeyTree(classIdSubkey, True)
                        Log.AppendIndented("+ Success")
                    End If
                    Return True
                Catch ex As Exception
                    Log.AppendIndented("- Error: {0}", ex.ToString)
                Finally
                    Log.Unindent()
                End Try
            End If
        Catch ex As Exception
            'ignore
        Finally
            If classKey IsNot Nothing Then
                ' Balances the Log.Indent taken once classKey was opened; the inner Indent and
                ' Unindent pair sits inside the second Try.
                Log.Unindent()
                classKey.Close()
            End If
        End Try
        Return False
    End Function
#End Region

    Public Shared Function GetPath(ByVal guid As String, ByVal name As String, ByVal view As Microsoft.Win32.RegistryView, ByVal hive As RegistryHive) As String
        If IsGuidFormat(guid) Then
            Dim key As Microsoft.Win32.RegistryKey = Nothing
            'reference for CLSID mapped keys: https://msdn.microsoft.com/en-us/library/windows/desktop/ms724235(v=vs.85).aspx
            Try
                ' Reads the default value of Classes\CLSID\<guid>\<name>; a guid without braces,
                ' including Nothing, returns Nothing.
                key = GetRegistryKey(GetMappedClassesPath(hive, "CLSID", guid, name), False, hive, view)
                If key IsNot Nothing Then
                    Dim value As Object = key.GetValue(String.Empty)
                    If TypeOf value Is String Then Return CStr(value)
                End If
            Catch ex As Exception
                'ignore exceptions reading this key, for whatever reason we won't find it
            Finally
                If key IsNot Nothing Then key.Close()
            End Try
        End If
    End Function

    Public Shared Function GetInprocServer(ByVal guid As String, ByVal view As Microsoft.Win32.RegistryView, ByVal hive As RegistryHive) As String
        Return GetPath(guid, "InprocServer32", view, hive)
    End Function

    Public Shared Function InferBitness(ByVal progId As String, ByVal hive As RegistryHive) As Integer
        'search each of the supported bitnesses for a local server, highest first
        For iBitness As Integer = Component.SupportedBitness.Length - 1 To 0 Step -1
            Dim candidateBitness As Integer = SupportedBitness(iBitness)
            Dim view As Microsoft.Win32.RegistryView = Component.GetRegistryView(candidateBitness)
            Dim guid As String = GetGuid(progId, view, hive)
            Dim path As String = GetPath(guid, "LocalServer32", view, hive)
            If path <> String.Empty Then
                Return candidateBitness
            End If
        Next
        ' Returning Nothing from an Integer function yields 0, meaning no LocalServer32 was found
        ' in any view.
        Return Nothing
    End Function

#Region "Instance Handling"
    Public Shared Function GetInstances(Of T)(ByVal identifier As String) As T()
        Dim instances As New List(Of T)
        Try
            ' Get the ROT
            Dim rot As IRunningObjectTable = GetRunningObjectTable(0)

            ' Get an enumerator for all running objects
            Dim rotEnum As IEnumMoniker = Nothing
            rot.EnumRunning(rotEnum)

            rotEnum.Reset()

            Dim pNext As IntPtr = Nothing
            Dim monikers(0) As IMoniker

            ' Loop through each running object
            While rotEnum.Next(1, monikers, pNext) = 0
                ' A moniker that fails to bind or name itself is skipped so the remaining entries
                ' are still enumerated.
                Try
                    Dim bc As IBindCtx = CreateBindCtx(0)

                    ' Retrieve the display name for this running object
                    Dim displayName As String = String.Empty
                    monikers(0).GetDisplayName(bc, Nothing, displayName)

                    ' Is this the object you care about?
                    If identifier = String.Empty OrElse displayName = identifier Then
                        Dim instance As Object = Nothing
                        rot.GetObject(monikers(0), instance)
                        If TypeOf instance Is T Then
                            instances.Add(CType(instance, T))
                        End If
                    End If
                Catch ex As Exception
                    'ignore
                End Try
            End While
        Catch ex As Exception
            'ignore
        End Try
        ' A failure before enumeration starts, such as no ROT, yields an empty array, never
        ' Nothing.
        Return instances.ToArray
    End Function

    Public Shared Function CreateInstance(Of T)(ByVal progId As String) As T
        Dim instance As T = Nothing
        Dim backer As Object = Nothing
        Try
            backer = CreateObject(progId)
            If TypeOf backer Is T Then instance = CType(backer, T)
        Catch ex As Exception
            'ignore
        Finally
            ' A created object that is not a T is released here, so no reference to the server is
            ' kept; the caller then gets Nothing.
            If instance Is Nothing AndAlso backer IsNot Nothing AndAlso backer.GetType().IsCOMObject Then ComObjects.ReleaseBlind(backer)
        End Try
        Return instance
    End Function

    ''' <summary>
    ''' PreserveSig False turns a failing HRESULT into an exception, which the callers catch.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("ole32.dll", PreserveSig:=False)>
    Private Shared Function GetRunningObjectTable(ByVal reserved As Integer) As IRunningObjectTable
    End Function

    <System.Runtime.InteropServices.DllImport("ole32.dll", PreserveSig:=False)>
    Private Shared Function CreateBindCtx(ByVal reserved As Integer) As IBindCtx
    End Function
#End Region
#End Region

#Region "Constructors"
    Public Sub New(ByVal fileName As String, ByVal name As String)
        MyBase.New(fileName, name, False, FileLocationEnum.AppRoot)
    End Sub
    Public Sub New(ByVal fileName As String, ByVal name As String, ByVal isOfficeAddin As Boolean)
        MyBase.New(fileName, name, isOfficeAddin, FileLocationEnum.AppRoot)
    End Sub
    Public Sub New(ByVal fileName As String, ByVal name As String, ByVal fileLocation As FileLocationEnum)
        MyBase.New(fileName, name, False, fileLocation)
    End Sub
    ''' <summary>
    ''' Only this constructor sets the namespace and class name, so ProgId is "&lt;relative
    ''' namespace&gt;.&lt;type name&gt;", e.g. "Util.ComComponent".
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal type As System.Type, ByVal baseNamespace As String, ByVal fileLocation As FileLocationEnum)
        MyBase.New(fileName, GetNamespace(type, baseNamespace), False, fileLocation)
        mBaseNamespace = baseNamespace
        mTypeName = GetNamespace(type, baseNamespace)
        mClassName = type.Name()
    End Sub
#End Region

#Region "Instance Properties"
    Public Overrides ReadOnly Property Type() As ComponentTypeEnum
        Get
            Return ComponentTypeEnum.COM
        End Get
    End Property
    Public Overridable ReadOnly Property ProgId() As String
        Get
            ' Built from the fields set by the type-based constructor; derived classes override
            ' this when they use the other constructors.
            Return GetProgId(mTypeName, mClassName)
        End Get
    End Property
    Public Overridable ReadOnly Property ClassId() As String
        Get
            Dim currentProgId As String = Me.ProgId
            If currentProgId <> String.Empty Then
                ' Looks up the class id in ClassesRoot under the default view, regardless of the
                ' component's bitness.
                Return GetGuid(currentProgId, Microsoft.Win32.RegistryView.Default, RegistryHive.ClassesRoot)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property RegistryView() As Microsoft.Win32.RegistryView
        Get
            Return Component.GetRegistryView(Bitness)
        End Get
    End Property
#End Region

#Region "Instance Methods"
#Region "Register"
    Public Overrides Function Register(ByVal [remove] As Boolean, ByVal privilege As PrivilegeEnum, ByRef message As String) As StatusEnum
        'ActiveX components, namely COM .ocx files are registered with Regsvr32.exe
        If FullPath = String.Empty Then Return StatusEnum.NoFile
        If Not System.IO.File.Exists(FullPath) Then
            Log.Append("Component '{0}' not found", FullPath)
            Return StatusEnum.NotFound
        End If
        ' A 32-bit component is registered with the regsvr32 under SystemX86, any other bitness
        ' with the one under System.
        Dim specialFolder As System.Environment.SpecialFolder = Generics.IIf(Bitness = 32, System.Environment.SpecialFolder.SystemX86, System.Environment.SpecialFolder.System)
        Dim folderPath As String = System.Environment.GetFolderPath(specialFolder)
        Dim registrar As String = System.IO.Path.Combine(folderPath, RegSvrExecutable)
        If Not System.IO.File.Exists(registrar) Then
            Log.Append("{0} not found in '{1}'", RegSvrExecutable, folderPath)
            Return StatusEnum.NoRegistrar
        End If
        'Note 1: if componentFullPath contains spaces, then regsvr32.exe will throw an error unless the component path is surrounded with literal double quotes
        'Note 2: regsvr32.exe does NOT follow the standard windows /<key> parameter convention. Case matters for /S and /U i.e. /s and /u
        'Note 3: regsvr32.exe removes quotes if present. Its just common practice to surround paths in double quotes to handle spaces
        '   additional reference material: https://technet.microsoft.com/en-us/library/ee624027(v=vs.100).aspx
        '       /n
        '           Instructs Regsvr32.exe not to call the DllRegisterServer or DllUnregisterServer function for the DLL.
        '           This parameter is used only in combination with the /i parameter to instruct Regsvr32.exe to pass a command line to the DllInstall function of the DLL.
        '       /s
        '           Runs Regsvr32.exe silently, without displaying any message boxes.
        '       vs.
        '       <none>
        '           If Register or Unregister is successful, a message box displays an indication letting you know that the operation succeeded.
        '           If regsvr32 fails, a message box displays with a description of the problem.
        Dim parameters As String = String.Format("{1}/s ""{0}""", FullPath, Strings.IIf([remove], "/u "))
        Return Run(registrar, parameters, privilege, True, message)
    End Function
#End Region

#Region "File Path Methods"
    Public Function GetInprocServer() As String
        Return GetInprocServer({RegistryHive.ClassesRoot}, Nothing)
    End Function
    Public Function GetInprocServer(ByVal searchHives As RegistryHive(), Optional ByRef foundHive As RegistryHive = Nothing) As String
        'inspect the registry at the component's bitness first, then at each other supported bitness, for the InprocServer32 entry
        'return the first InprocServer32 path found
        Dim currentProgId As String = Me.ProgId
        Dim path As String = Nothing
        ' The component's own bitness view is searched first, then every other supported view,
        ' each across all given hives in order.
        Dim views As New List(Of Microsoft.Win32.RegistryView)({Component.GetRegistryView(Bitness)})
        For Each candidateBitness As Integer In SupportedBitness
            If candidateBitness <> Me.Bitness Then views.Add(Component.GetRegistryView(candidateBitness))
        Next
        For Each view As Microsoft.Win32.RegistryView In views
            For Each hive As Microsoft.Win32.RegistryHive In searchHives
                Dim _path As String = GetInprocServer(GetGuid(currentProgId, view, hive), view, hive)
                If _path <> String.Empty Then
                    Log.AppendIndented("    + Found '{0}'", _path)
                    ' Only the first hit is returned with its hive, but every hit is logged, so
                    ' duplicate registrations in other views or hives show up.
                    If path = String.Empty Then
                        path = _path
                        foundHive = hive
                    End If
                End If
            Next
        Next
        ' Resets the ByRef hive when nothing was found, so callers never see the hive from a
        ' previous call.
        If path Is Nothing Then foundHive = Nothing
        Return path
    End Function
#End Region

#Region "Delete Registry Keys"
    Public Function Clean(ByVal hive As RegistryHive) As Boolean
        ' Cleans the component's own registry view; use the overload below to clean another view.
        Return DeleteClassKey(Me.ProgId, hive, Me.RegistryView)
    End Function
    Public Function Clean(ByVal hive As RegistryHive, ByVal view As Microsoft.Win32.RegistryView) As Boolean
        Return DeleteClassKey(Me.ProgId, hive, view)
    End Function
#End Region

#Region "Run"
    Protected Overloads Function Run(ByVal registrar As String, ByVal parameters As String, ByVal privilege As PrivilegeEnum, ByVal checkExitCodes As Boolean, ByRef message As String) As StatusEnum
        Dim status As StatusEnum = Run(registrar, parameters, privilege, message)
        Dim exitCode As Integer = 0
        ' The message is read as an exit code only on Failure; e.g. "5" becomes the Win32 text
        ' "Access is denied.", which replaces the message.
        If status = StatusEnum.Failure AndAlso checkExitCodes AndAlso Integer.TryParse(message, exitCode) Then
            Try
                Dim ex As New System.ComponentModel.Win32Exception(exitCode)
                If ex.Message <> String.Empty Then
                    message = ex.Message
                    Log.Append(message)
                    Return status
                End If
            Catch ex As Exception
                'ignore
            End Try
        Else
            Return status
        End If
    End Function
#End Region
#End Region
End Class
