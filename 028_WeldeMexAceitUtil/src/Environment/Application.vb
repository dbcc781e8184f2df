' Keeps application-wide settings (license, version, titles, icons, options) as shared properties
' whose values live in per-assembly-family dictionaries, not in fields. Each accessor passes its
' own MethodBase to GetProperty or SetProperty, and GetName turns get_X and set_X into the same
' key "Application.X". Data chooses the collection in this order: an explicit caller's namespace,
' then the SharedAssembly name, then the family of the entry method, and otherwise the shared
' Defaults collection. A family collection that lacks a key reads from Defaults, then from the
' supplied default, so values set while no family resolves act as defaults for every family. The
' shared constructor gives License its environment before any member is used.
Option Compare Text

Imports WeldeMex.Aceit.Licenser
Imports WeldeMex.Aceit.Util.Settings
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Environment

    Public Class Application

#Region "Properties"

        ''' <summary> The shared assembly, used in testing, benchmarking, etc. </summary>
        Public Shared Property SharedAssembly As Assembly
            Get
                ' Kept in a plain shared field, not in the per-family data, because Data reads it
                ' to choose the family.
                Return sSharedAssembly
            End Get
            Set(ByVal value As Assembly)
                sSharedAssembly = value
            End Set
        End Property

        Public Shared Property ActiveLicense As License
            Get
                ' GetCurrentMethod here is get_ActiveLicense, which GetName maps to the same key
                ' the setter uses.
                Return GetProperty(Of License)(MethodBase.GetCurrentMethod, Nothing)
            End Get
            Set(ByVal value As License)
                SetProperty(Of License)(MethodBase.GetCurrentMethod, value)
                ' Setting a license also records its group; setting Nothing leaves LicenseGroup as
                ' it was.
                If (value IsNot Nothing) Then LicenseGroup = value.Group
            End Set
        End Property

        Public Shared Property LicenseGroup As LicenseGroupEnum
            Get
                ' Reads as Fullest until a group is stored.
                Return GetProperty(Of LicenseGroupEnum)(MethodBase.GetCurrentMethod, LicenseGroupEnum.Fullest, Nothing)
            End Get
            Set(ByVal value As LicenseGroupEnum)
                SetProperty(Of LicenseGroupEnum)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared Property Use64BitResources As Boolean
            Get
                Return GetProperty(Of Boolean)(MethodBase.GetCurrentMethod, False)
            End Get
            Set(ByVal value As Boolean)
                SetProperty(Of Boolean)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared Property AceitVersion As String
            Get
                ' Runtime.GetAssemblyVersion is evaluated on every read, even when a stored value
                ' exists, because arguments are computed before the call.
                Return GetProperty(Of String)(MethodBase.GetCurrentMethod(), Runtime.GetAssemblyVersion)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared Property Build As String
            Get
                Return GetProperty(Of String)(MethodBase.GetCurrentMethod, String.Empty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared Property ReleaseDate As DateTime
            Get
                ' As with AceitVersion, Runtime.GetAssemblyDate runs on every read.
                Return GetProperty(Of DateTime)(MethodBase.GetCurrentMethod, Runtime.GetAssemblyDate)
            End Get
            Set(ByVal value As DateTime)
                SetProperty(Of DateTime)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared Property Currency As String
            Get
                Return GetProperty(Of String)(MethodBase.GetCurrentMethod, "$")
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared Property Title As String
            Get
                Return GetProperty(Of String)(MethodBase.GetCurrentMethod, "ACEIT")
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared Property Description As String
            Get
                Return GetProperty(Of String)(MethodBase.GetCurrentMethod, String.Empty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared ReadOnly Property Options As OptionsCollection
            Get
                ' Created on first read. A family without its own collection can receive the one
                ' stored in Defaults through the GetValue fallback.
                Dim result As OptionsCollection = GetProperty(Of OptionsCollection)(MethodBase.GetCurrentMethod, Nothing)
                If (result Is Nothing) Then
                    result = New OptionsCollection(SettingsPath())
                    ' Storing it makes later reads reuse the same collection instead of creating a
                    ' new one each time.
                    SetProperty(Of OptionsCollection)(MethodBase.GetCurrentMethod, result)
                End If
                Return result
            End Get
        End Property

        Public Shared Property SmallIcon As Icon
            Get
                Return GetProperty(Of Icon)(MethodBase.GetCurrentMethod, Nothing)
            End Get
            Set(ByVal value As Icon)
                SetProperty(Of Icon)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared Property LargeIcon As Icon
            Get
                Return GetProperty(Of Icon)(MethodBase.GetCurrentMethod, Nothing)
            End Get
            Set(ByVal value As Icon)
                SetProperty(Of Icon)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

        Public Shared ReadOnly Property Copyright As String
            Get
                ' Only the year of ReleaseDate is used, through the {0:yyyy} format.
                Return String.Format("Copyright © 1992-{0:yyyy}, WeldeMex, Inc. Unpublished-rights reserved under the copyright laws of the United States.", Application.ReleaseDate)
            End Get
        End Property

        Public Shared ReadOnly Property SettingsPath As String
            Get
                ' Depends on Title, so changing Title only affects Options collections created
                ' afterwards.
                Return Files.JoinNameAndPath(FileLocations.Path(FileLocationEnum.UserSettings), Application.Title)
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the host for the application.  Empty string will treat the
        ''' application as a stand-alone executable.
        ''' </summary>
        Public Shared Property AddInHost As String
            Get
                Return GetProperty(Of String)(MethodBase.GetCurrentMethod, String.Empty)
            End Get
            Set(ByVal value As String)
                SetProperty(Of String)(MethodBase.GetCurrentMethod, value)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Created at type initialization. DataCollection.SetValue writes each stored value to it,
        ''' and because this field is public, it checks for Nothing first.
        ''' </summary>
        Public Shared Log As Log = New Log(Log.ModeEnum.Debug)

        Private Shared sSharedAssembly As Assembly

        ''' <summary>
        ''' Maps assembly families to the instance-specific data collection.
        ''' </summary>
        Private Shared sInstanceData As Dictionary(Of String, DataCollection) = New Dictionary(Of String, DataCollection)

        ''' <summary>
        ''' The private constructor leaves only the shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        Shared Sub New()

            ' A shared constructor runs once before the first use of any shared member, so License
            ' has this environment before ActiveLicense is read.
            License.Environment = New LicenserEnvironment

        End Sub

        ''' <summary>
        ''' Get value tied to the caller's assembly family, or use the stand-alone 
        ''' entry assembly family.
        ''' </summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Shared Function GetProperty(Of T)(ByVal owner As MethodBase, ByVal [default] As T, Optional caller As MethodBase = Nothing) As T

            'Get the value based on the caller
            Return Data(caller).GetValue(Of T)(GetName(owner), [default])

        End Function

        ''' <summary>
        ''' Set value tied to the caller's assembly family, or use the stand-alone 
        ''' entry assembly family.
        ''' </summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Shared Sub SetProperty(Of T)(ByVal owner As MethodBase, ByVal value As T, Optional caller As MethodBase = Nothing)

            'Set the value based on the caller
            Data(caller).SetValue(Of T)(GetName(owner), value)

        End Sub

        ''' <summary>
        ''' Get a property name based on the method.
        ''' </summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Private Shared Function GetName(ByVal method As MethodBase) As String
            ' Under Option Compare Text, the pattern "?et_*" matches get_ and set_ in any case,
            ' and four characters are removed. Example: get_Title becomes Title, giving the key
            ' "Application.Title".
            If (Not method Is Nothing) Then
                Dim name As String = method.Name
                If (name Like "?et_*") Then name = name.Substring(4)
                ' The declaring type's name in the key keeps same-named properties of different
                ' classes apart.
                Return method.DeclaringType.Name + "." + name
            End If
        End Function

        ''' <summary>
        ''' Get shared data for assembly based on current information (bluid, version, etc.)
        ''' </summary>
        <MethodImpl(MethodImplOptions.NoInlining)>
        Private Shared Function Data(ByVal caller As MethodBase, Optional ByVal traceLog As Log = Nothing) As DataCollection

            'Get caller's namespace, shared assembly's name, the entry method namespace, 
            Dim assemblyFamily As String = Nothing
            Dim entryMethod As MethodBase

            ' An explicit caller wins over SharedAssembly, which wins over entry-method discovery.
            If caller IsNot Nothing Then

                'If there is a caller (usually just for MCMTestHarness or benchmarking)
                assemblyFamily = caller.DeclaringType.Namespace

            ElseIf (Not sSharedAssembly Is Nothing) Then

                'If a shared assembly has been set (usually just for MCMTestHarness or benchmarking)
                assemblyFamily = sSharedAssembly.FullName

            Else

                'If no caller or shared assembly was available
                entryMethod = Runtime.GetEntryMethod(False, traceLog)
                ' The entry method is first looked up with False, and the True lookup is only
                ' tried if that finds no declaring type.
                If (Not entryMethod Is Nothing AndAlso Not entryMethod.DeclaringType Is Nothing) Then

                    If (Not traceLog Is Nothing) Then traceLog.Append("EntryMethod = '{0}'", entryMethod.ToString())

                    'That is, if Print Preview is able to get the entry assembly
                    assemblyFamily = Runtime.GetAssemblyFamily(entryMethod.DeclaringType.Namespace, False)

                Else

                    'Else Getting entry assembly from print preview wouldn't work, so use managed entry assembly
                    entryMethod = Runtime.GetEntryMethod(True, traceLog)
                    If (Not entryMethod Is Nothing AndAlso Not entryMethod.DeclaringType Is Nothing) Then

                        If (Not traceLog Is Nothing) Then traceLog.Append("EntryMethod = '{0}'", entryMethod.ToString())

                        'That is, if Print Preview is unable to get the entry assembly
                        assemblyFamily = Runtime.GetAssemblyFamily(entryMethod.DeclaringType.Namespace, True)

                    End If
                End If
            End If

            'If we don't know or have a caller return the default or if our storage is not initialized
            If (assemblyFamily Is Nothing OrElse sInstanceData Is Nothing) Then Return DataCollection.Defaults

            'Get the existing data or add new data to the dictionary
            If (sInstanceData.ContainsKey(assemblyFamily)) Then
                ' Dictionary uses its own ordinal comparer, so family keys are case-sensitive
                ' despite Option Compare Text.
                Return sInstanceData(assemblyFamily)
            Else
                ' A new family collection starts empty, so its reads fall through to Defaults
                ' until values are set.
                Dim result As DataCollection = New DataCollection(assemblyFamily)
                sInstanceData.Add(assemblyFamily, result)
                Return result
            End If

        End Function


#Region "Classes"

        ''' <summary>
        ''' Gives License the license-agreement folder and the registry key under HKLM where
        ''' licenses are kept.
        ''' </summary>
        Private Class LicenserEnvironment
            Implements IEnvironment

            Public Function GetLicenseAgreementPath() As String Implements IEnvironment.GetLicenseAgreementPath
                Return FileLocations.Path(FileLocationEnum.LicenseAgreements)
            End Function

            Public Function GetLicensesRegistryKey(ByVal writable As Boolean) As Microsoft.Win32.RegistryKey Implements IEnvironment.GetLicensesRegistryKey
                Try
                    ' Any exception, for example when a writable key is refused, returns Nothing,
                    ' so callers must handle a missing key.
                    Return Registry.OpenSubKey(My.Computer.Registry.LocalMachine, Registry.GetLicensePath(), writable)
                Catch ex As Exception
                    Return Nothing
                End Try
            End Function

        End Class

        Private Class DataCollection

            Public Sub New(ByVal key As String)

                ' In VB, Nothing equals String.Empty here, so both Nothing and "" produce the name
                ' "Defaults".
                If (key <> String.Empty) Then

                    mName = key

                Else

                    mName = "Defaults"

                End If

            End Sub

            ''' <summary>
            ''' This single instance ends every GetValue fallback chain.
            ''' </summary>
            Public Shared ReadOnly Defaults As DataCollection = New DataCollection(Nothing)

            Private mName As String = Nothing

            ''' <summary>
            ''' Values are boxed and keyed by "Class.Property" from GetName.
            ''' </summary>
            Private mValues As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Function GetValue(Of T)(ByVal key As String, ByVal [default] As T) As T
                If (mValues.ContainsKey(key)) Then
                    Dim value As Object = mValues(key)
                    ' A stored value that is not a T, including a stored Nothing, falls out of the
                    ' If without a Return and gives T's default value, not [default].
                    If (TypeOf value Is T) Then Return CType(value, T)
                ElseIf (Not DataCollection.Defaults Is Me) Then
                    ' A family collection without the key asks Defaults, which returns [default]
                    ' if it lacks the key too.
                    Return DataCollection.Defaults.GetValue(key, [default])
                Else
                    Return [default]
                End If
            End Function

            <MethodImpl(MethodImplOptions.NoInlining)>
            Public Sub SetValue(Of T)(ByVal key As String, ByVal value As T)
                mValues(key) = value
                ' The format reorders the arguments, giving lines like "Set
                ' Defaults.Application.Title = 'ACEIT'".
                If (Not Application.Log Is Nothing) Then Application.Log.Append("Set {2}.{0} = '{1}'", key, value, mName)
            End Sub


        End Class

#End Region

    End Class


End Namespace
