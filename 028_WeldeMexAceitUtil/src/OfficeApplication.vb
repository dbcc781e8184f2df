Option Compare Text

Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Imports Microsoft.Win32

''' <summary>
''' Implements some common functionality for Excel, Word, and MS Project.
''' </summary>
''' <remarks>
''' </remarks>
Public MustInherit Class OfficeApplication
    Inherits ComComponent

#Region " shared members "

    '---------------------------------------------------------------------------------------------------------------
    ' The implementation in ComComponent won't work for OfficeApplication
    ' because they have ClassId entries AND InprocServer32 entries under the
    ' "6bit" Classes CLSID key.
    ' The best example of this is Microsoft.Office.Interop.Word.Application that
    ' has ProgId = Microsoft.Office.Interop.Word.Application.8, but the
    ' ClassId = 000209FF-0000-0000-C000-000000000046, which has a sub-key per Windows version:
    '   \HKEY_CLASSES_ROOT\WOW6432Node\CLSID\{000209FF-0000-0000-C000-000000000046}
    '       \InprocServer32
    '       \LocalService
    '       \1.9   <--- This is the actual CLSID entry.  There is no ProgId in this case, yourr basic dog's breakfast!
    '       \2.0
    '       \3.0
    '       \4.0
    '---------------------------------------------------------------------------------------------------------------
    Public Enum InternalName
        ''' <summary>
        ''' Members start at 1, so 0, the default of the enum, means no match. GetDisplayName
        ''' filters it out with IsDefined, and GetExecutableName has no case for it.
        ''' </summary>
        Excel = 1
        Word = 2
        MSProject = 3
        PowerPoint = 4
    End Enum

    ''' <summary>
    ''' Requires that machine has the Microsoft Office PIA's Excel, PowerPoint, MSProject, Office, and/or Word installed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Shadows ReadOnly OfficeNamespace As String = "Microsoft.Office.Interop"
    ''' <summary>
    ''' Shadows hides the base members with the same names, so shared code in this class
    ''' resolves ProgIds and namespaces against the Office interop values.
    ''' </summary>
    Public Shared Shadows ReadOnly ClassName As String = "Application"

    Public Shared Function GetInternalName(ByVal item As Object) As InternalName
        If TypeOf item Is InternalName Then
            Return item
        ElseIf TypeOf item Is String Then
            ' Strings are matched against the enum names, so "Project" is not the same as
            ' MSProject.
            Return [Enum].ParseEnum(Of InternalName)(CStr(item), CType(Nothing, InternalName))
        ElseIf TypeOf item Is OfficeApplication Then
            Return [Enum].ParseEnum(Of InternalName)(CType(item, OfficeApplication).Name, CType(Nothing, InternalName))
        ElseIf TypeOf item Is System.Type Then
            Return [Enum].ParseEnum(Of InternalName)(GetNamespace(CType(item, System.Type), OfficeNamespace), CType(Nothing, InternalName))
        Else
            ' Nothing converts to 0 here, which is not a defined member.
            Return Nothing
        End If
    End Function

    Public Shared Shadows Function GetDisplayName(ByVal item As Object) As String
        Dim value = GetInternalName(item)
        Select Case value
            ' Project is registered under "Project", not under the enum name MSProject.
            Case InternalName.MSProject : Return "Project"
            Case Else
                If [Enum].IsDefined(value) Then
                    Return value.ToString
                End If
        End Select
        Return Nothing
    End Function

    Public Shared Shadows Function GetExecutableName(ByVal item As Object) As String
        Select Case GetInternalName(item)
            Case InternalName.Excel : Return "Excel.exe"
            Case InternalName.MSProject : Return "Winproj.exe"
            Case InternalName.PowerPoint : Return "Powerpnt.exe"
            Case InternalName.Word : Return "Winword.exe"
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the installation root folder for the specified office application and version.
    ''' </summary>
    ''' <param name="item">Can be an OfficeApplication, Type, String, or InternalName value</param>
    ''' <param name="version">The office version as in yyyy.0 (i.e. 2013.0)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetInstallRoot(ByVal item As Object, ByVal version As String) As String
        Dim applicationName = GetDisplayName(item)
        ' In VB, Nothing equals String.Empty, so an unrecognised item ends the function here
        ' and returns Nothing.
        If applicationName = String.Empty Then Exit Function

        Dim root As RegistryKey = Nothing
        Dim answer As String = Nothing

        ' ------------------------------------------------------------------------------------------------------
        ' GOTCHA: On 64-bit windows, there are two registry trees for installed 32 bit applications.  You must
        '   read equivalent paths in HKEY_LOCAL_MACHINE\SOFTWARE:
        '       - the 64-bit keys are at HKEY_LOCAL_MACHINE\SOFTWARE\
        '       - the 32-bit keys are at HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\
        ' Coincidentally and totally unrelated - Office applications must be 32-bit
        ' Office 365 specifically installes a 64-bit or 32-bit version of species based on the install file you run.
        '
        ' So, we MUST look for 32-bit info here as we are only concerned w/ installed Office apps.
        ' ---------------------------------------------------------------------------------------------------------

        Try
            ' Only the 32-bit registry view is read. For MSProject the path segment is the
            ' display name, giving SOFTWARE\Microsoft\Office\{version}\Project\InstallRoot.
            root = GetRegistryKey($"SOFTWARE\Microsoft\Office\{version}\{applicationName}\InstallRoot", False, RegistryHive.LocalMachine, RegistryView.Registry32)
            If Not root Is Nothing Then
                Dim value = root.GetValue("Path")
                ' A missing or non-string Path value falls through and the method returns
                ' Nothing.
                If TypeOf value Is String Then
                    Return CType(value, String)
                End If

                ' Exit Try still runs Finally, so the key is closed on every path, including
                ' the early Return.
                Exit Try
            End If
#If DEBUG Then
        Catch ex As Exception
#Else
        Catch
#End If
        Finally
            If Not root Is Nothing Then
                root.Close()
            End If
        End Try

        Return answer
    End Function

    ''' <summary>
    ''' Determines Between 32 and 64 bit OS
    ''' </summary>
    ''' <returns>Bitness = {0=indeterminant, 32, or 64}</returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function InferBitness() As Integer
        Dim answer As Integer

        ' We do not know if we got here by calling the AceRegistry_##bit.dll as the parent item in the
        ' Environment.Components collection.  We have to look for a registry key instead of checking that item's ClassId.

        For Each item As InternalName In [Enum].GetValues(Of InternalName)()
            ' Names are tried in declared order (Excel, Word, MSProject, PowerPoint), and the
            ' first positive bitness wins. 0 means none of them could be resolved.
            answer = InferBitness(GetProgId(item.ToString, ClassName), RegistryHive.ClassesRoot)
            If answer > 0 Then Return answer
        Next

        Return 0
    End Function

#End Region

    Private mClassId As String
    Protected Sub New(ByVal applicationType As System.Type)
        ' The executable name comes from the application type. MSProject, for example, maps to
        ' Winproj.exe.
        MyBase.New(GetExecutableName(applicationType), applicationType, OfficeNamespace, Environment.FileLocationEnum.Office)

        Log.Append("Reading {0}'s COM registration", DisplayName)

        ' MyBase.ClassId calls the base implementation. The override below returns this field,
        ' so reading ClassId here would only return Nothing.
        mClassId = MyBase.ClassId

        If mClassId <> String.Empty Then
            Log.AppendIndented("    + CLSID = '{0}'", mClassId)
        End If
    End Sub

#Region " restarters "
    ''' <summary>
    ''' Lets us initialize variables needed for restarts easily.
    ''' </summary>
    Public Overridable Sub Initialize()
        ' Nothing is done until an instance has been obtained.
        If _Application Is Nothing Then Exit Sub

        If WasRunning Then
            Log.Append("Application was already running, no further action required")
        Else
            Log.Append("Application was not running, need to make sure that initial user file exists")
            _EnsureUserFile()
        End If
        ' Visibility failures are only logged, so Initialize never throws because of them.
        Try
            Log.Append("Checking application visibility")
            If IsVisible = TriState.True Then
                Log.Append("    + Application is already visibile")
            Else
                Log.Append("Making application visible")
                IsVisible = TriState.True
            End If
        Catch ex As Exception
            Log.Append("    - Error setting visibility")
        End Try
    End Sub


    ''' <summary>
    ''' Restarts if application isn't running or attempts to quit running instance
    ''' </summary>
    ''' <returns>Whether application is running.</returns>
    ''' <remarks></remarks>
    Public Function Restart() As Boolean
        If _Application Is Nothing Then
            Log.Append("Start application")
            ' WasRunning and IsVisible are properties passed ByRef, so VB copies whatever
            ' _GetInstance writes back into them through their setters.
            _Application = _GetInstance(False, WasRunning, IsVisible)
        ElseIf Not WasRunning AndAlso Close() Then
            Log.Append("Restart application")

            ' Make sure application instance gets released
            _Application = Nothing

            ' Get a clean instance
            _Application = _GetInstance(True, WasRunning, IsVisible)
        Else
            Return False
        End If

        If Not _Application Is Nothing Then
            Log.Append("Using '{0}'", Caption)
            Log.AppendIndented("Version = {0}, {1}-bit", Version, Bitness)
            Log.AppendIndented("Path = '{0}'", Path)
            Log.AppendIndented("Visible = {0}", IsVisible)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Attempts to close front-most instance
    ''' </summary>
    ''' <returns>Whether the instance was shutdown.</returns>
    ''' <remarks></remarks>
    Public Function Close() As Boolean
        Log.Append("Quitting application")
        ' With no instance the function ends without a Return, so it yields False.
        If Not _Application Is Nothing Then
            _Quit()
            Return _Release()
        End If

    End Function

    Private _WasRunning As Boolean
    Public Property WasRunning() As Boolean
        Get
            Return _WasRunning
        End Get
        Set(ByVal value As Boolean)
            _WasRunning = value
        End Set
    End Property

    Private _PreferVersion As String
    Public Property PreferVersion() As String
        Get
            Return _PreferVersion
        End Get
        Set(ByVal value As String)
            _PreferVersion = value
        End Set
    End Property

    Protected MustOverride Property _Application() As Object

    Protected MustOverride Sub _Quit()
    Protected MustOverride Sub _EnsureUserFile()
    Protected MustOverride Function _Release() As Boolean

    ''' <summary>
    ''' Finds the specified AddIn object.
    ''' </summary>
    ''' <param name="progId">The ProgId of the AddIn object</param>
    ''' <returns>sm_Instance.AddIns.Item(progId)</returns>
    Public Function FindAddIn(Of AddinType)(ByVal progId As String) As AddinType
        Return FindAddIn(Of AddinType)(_Application, progId)
    End Function

    ''' <summary>
    ''' Finds the specified AddIn object.
    ''' </summary>
    ''' <param name="instance">Specific instance to find an add-in within</param>
    ''' <param name="progId">The ProgId of the AddIn object</param>
    ''' <returns>instance.AddIns.Item(progId)</returns>
    Public Function FindAddIn(Of AddinType)(ByVal instance As Object, ByVal progId As String) As AddinType
        ' The .Net wrappers that use lateBinding = True should just return the desired AddIn
        ' while those created using the vbInterop (compiled with PIA's) may return Nothing.
        Dim result = _FindAddIn(instance, progId)

        ' TypeOf is False for Nothing, so an add-in that is not found, or one of another type,
        ' yields the default of AddinType.
        If TypeOf result Is AddinType Then
            Return CType(result, AddinType)
        End If

        Return Nothing
    End Function

    Protected MustOverride Function _FindAddIn(ByVal instance As Object, ByVal progId As String) As Object

#End Region

#Region " properties "

    Public MustOverride ReadOnly Property Path() As String

    Public ReadOnly Property DisplayName() As String
        Get
            ' The runtime subclass name is used, so the constructor log names the derived
            ' class, not OfficeApplication.
            Return TypeName(Me)
        End Get
    End Property

    Public ReadOnly Property Version() As String
        Get
            Return Version(_Application)
        End Get
    End Property
    Public MustOverride ReadOnly Property Version(ByVal instance As Object) As String

    Public ReadOnly Property Caption() As String
        Get
            Return Caption(_Application)
        End Get
    End Property
    Public MustOverride ReadOnly Property Caption(ByVal instance As Object) As String

    Private mWeThinkItsVisible As TriState = TriState.Default
    Public Property IsVisible() As TriState
        Get
            ' A value set while no instance existed hides the live state until a later
            ' assignment resets the cache to Default.
            If mWeThinkItsVisible = TriState.Default AndAlso Not _Application Is Nothing Then
                Return Convert.ToTriState(IsVisible(_Application))
            Else
                Return mWeThinkItsVisible
            End If
        End Get
        Set(ByVal value As TriState)
            ' Without an instance the requested value is only remembered. Restart hands it to
            ' _GetInstance through the ByRef isVisible argument.
            If value = TriState.Default OrElse _Application Is Nothing Then
                mWeThinkItsVisible = value

            ElseIf value = TriState.True Then
                ' When the cached visibility disagrees with the instance's live Visible value,
                ' the instance is hidden first, so the True assignment below always follows a
                ' real change.
                If IsVisible(_Application) <> Convert.ToBoolean(IsVisible) Then
                    IsVisible(_Application) = False
                End If
                IsVisible(_Application) = True
                ' The cache is reset to Default after any real assignment, so later reads of
                ' IsVisible query the live instance again.
                mWeThinkItsVisible = TriState.Default
            Else
                IsVisible(_Application) = False
                mWeThinkItsVisible = TriState.Default
            End If
        End Set
    End Property
    Public MustOverride Property IsVisible(ByVal instance As Object) As Boolean

    Public Overrides ReadOnly Property Type() As ComponentTypeEnum
        Get
            Return ComponentTypeEnum.Office
        End Get
    End Property

    ''' <summary>
    ''' Application ClassId is key into VB6/Basic and .Net when using VBA for scripting.
    ''' </summary>
    ''' <remarks>
    ''' This is NOT the VB6/Basic compatible ClassId.
    ''' Use baseCollection.GetKey(component.ProgId + ".Application")
    ''' to retrieve the public appropriate key into VB6/Basic or VB.Net when 
    ''' using the runtime VBA object.
    ''' </remarks>
    Public Overrides ReadOnly Property ClassId() As String
        Get
            Return mClassId
        End Get
    End Property

    Public Overridable ReadOnly Property RegistryName() As String
        Get
            ' Subclasses override this when the registry folder name differs from Name.
            Return Name
        End Get
    End Property

    ''' <summary>
    ''' Gets the running application instances that match the preferred version.
    ''' </summary>
    ''' <returns>The matching application instances.</returns>
    Public Function GetInstances(Of ApplicationType)(ByVal excludeCurrent As Boolean, ByVal excludeNotVisible As Boolean) As ApplicationType()
        Dim answer As New List(Of ApplicationType)

        Dim instances = _GetInstances(Of ApplicationType)(AddressOf IsPreferredVersion(Of ApplicationType))
        If Not instances Is Nothing Then
            ' With no filters the whole matching set is copied without a per-item visibility
            ' call.
            If Not excludeCurrent AndAlso Not excludeNotVisible Then
                answer.AddRange(instances)
            Else
                Dim current = _Application

                For Each item In instances
                    ' This compares references, so only the exact object held in _Application
                    ' is skipped.
                    If excludeCurrent AndAlso (CObj(item) Is current) Then Continue For
                    If excludeNotVisible AndAlso Not IsVisible(item) Then Continue For

                    answer.Add(item)
                Next
            End If
        End If

        Return answer.ToArray
    End Function
    Protected MustOverride Function _GetInstances(Of ApplicationType)(ByVal selects As Generics.SelectionDelegate(Of ApplicationType)) As ApplicationType()

    Public Function GetCurrentInstance(Of ApplicationType)() As ApplicationType
        Dim instance = _Application
        ' Yields the type's default, Nothing for a reference type, when there is no instance
        ' or it is not an ApplicationType.
        If TypeOf instance Is ApplicationType Then Return CType(instance, ApplicationType)
    End Function

#End Region
    Protected Function IsPreferredVersion(Of ApplicationType)(ByVal instance As ApplicationType) As Boolean
        ' An unset PreferVersion (Nothing or empty) accepts every instance. Option Compare
        ' Text makes the version match case-insensitive.
        If PreferVersion = String.Empty Then
            Return True
        ElseIf PreferVersion = Version(instance) Then
            Return True
        End If

        Return False
    End Function

#Region " helper methods "
    Protected MustOverride Function _GetInstance(ByVal preferNew As Boolean, ByRef wasRunning As Boolean, ByRef isVisible As TriState) As Object

    ''' <summary>
    ''' Gets the current user's Resiliency\DisabledItems registry key for this application.
    ''' </summary>
    ''' <param name="writable">True to open for writing</param>
    ''' <returns>CurrentUser(\Software\Microsoft\Office\{Version}\{RegistryName}\Resiliency\DisabledItems)</returns>
    Public Overloads Function GetDisabledItemsKey(ByVal writable As Boolean) As RegistryKey
        ' Note the argument order: {1} is Version, read from the current instance, and {0} is
        ' RegistryName. This gives
        ' Software\Microsoft\Office\{Version}\{RegistryName}\Resiliency\DisabledItems.
        Return GetRegistryKey(String.Format("Software\Microsoft\Office\{1}\{0}\Resiliency\DisabledItems", RegistryName, Version), writable, RegistryHive.CurrentUser, RegistryView.Registry32)
    End Function

    ''' <summary>
    ''' Gets the current user's Addins\{progId} registry key for this application.
    ''' </summary>
    ''' <param name="progId">The registered ProgId of the add-in.</param>
    ''' <param name="writable">True to open for writing</param>
    ''' <returns>CurrentUser(\Software\Microsoft\Office\{RegistryName}\Addins\{progId})</returns>
    Public Overloads Function GetAddinsKey(ByVal progId As String, ByVal writable As Boolean) As RegistryKey
        ' Unlike the DisabledItems key, this path has no version segment, so it is shared by
        ' every installed version.
        Return GetRegistryKey(String.Format("Software\Microsoft\Office\{0}\Addins\{1}", RegistryName, progId), writable, RegistryHive.CurrentUser, RegistryView.Registry32)
    End Function

#End Region
End Class
