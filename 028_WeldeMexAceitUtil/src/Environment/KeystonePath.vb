' Keystones are placeholder tokens such as "<App Root>" that can sit inside a stored path and are
' replaced by a real folder only when the path is read. One shared table gives each keystone its
' token. A second table says how the keystone resolves: a special folder, a helper for Program
' Files or Program Data, or a registry entry named after the token with a built-in fallback.
' ExpandKeystones swaps tokens for their resolved paths and repeats the swap, because those paths
' may hold tokens too. An instance holds one unexpanded path plus the version used for registry
' lookups when it is turned into text.
Option Compare Text

Namespace Environment
    Public Class KeystonePath
        Public Shared Log As New Util.Log(Util.Log.ModeEnum.None)

        ''' <summary>
        ''' The raw path as given, with tokens left in; only ToString(False) expands it.
        ''' </summary>
        Private mPath As String
        Private mAceitVersion As String

        ''' <summary>
        ''' The shared field initializers for both dictionaries run before this body, so both exist
        ''' here. Every keystone first resolves through a registry entry whose name is its own
        ''' token, and the system keystones are then switched to a fixed source.
        ''' </summary>
        Shared Sub New()
            Log.Append("Initializing Keystone names")
            mKeystoneNames.Add(KeystoneEnum.System, "<System>")
            mKeystoneNames.Add(KeystoneEnum.ProgramFiles, "<Program Files>")
            mKeystoneNames.Add(KeystoneEnum.ProgramData, "<Program Data>")
            mKeystoneNames.Add(KeystoneEnum.CommonProgramFiles, "<Common Program Files>")
            mKeystoneNames.Add(KeystoneEnum.UserAppData, "<User App Data>")
            mKeystoneNames.Add(KeystoneEnum.SharedAppData, "<Shared App Data>")
            mKeystoneNames.Add(KeystoneEnum.MyDocuments, "<My Documents>")
            mKeystoneNames.Add(KeystoneEnum.AppRoot, "<App Root>")
            mKeystoneNames.Add(KeystoneEnum.AppDataRoot, "<App Data Root>")
            mKeystoneNames.Add(KeystoneEnum.AppFilesRoot, "<App Files Root>")
            mKeystoneNames.Add(KeystoneEnum.UserDataRoot, "<User Data Root>")
            mKeystoneNames.Add(KeystoneEnum.WebSiteRoot, "<Website Root>")

            Log.Append("Initializing keystone location defaults")
            For Each keystoneId As KeyValuePair(Of Util.Environment.KeystoneEnum, String) In mKeystoneNames
                mKeystoneLocations.Add(keystoneId.Key, keystoneId.Value)
            Next

            Log.Append("Overriding system keystone locations")
            ' Storing a SpecialFolder or KeystoneEnum in place of the token string changes which
            ' branch the getter takes, and the setter then refuses these keystones.
            mKeystoneLocations(KeystoneEnum.System) = System.Environment.SpecialFolder.System
            mKeystoneLocations(KeystoneEnum.CommonProgramFiles) = System.Environment.SpecialFolder.CommonProgramFiles
            mKeystoneLocations(KeystoneEnum.UserAppData) = System.Environment.SpecialFolder.ApplicationData
            mKeystoneLocations(KeystoneEnum.SharedAppData) = System.Environment.SpecialFolder.CommonApplicationData
            mKeystoneLocations(KeystoneEnum.MyDocuments) = System.Environment.SpecialFolder.Personal
            ' ProgramFiles and ProgramData keep their own enum value as a marker, which the getter
            ' resolves through the Files helpers.
            mKeystoneLocations(KeystoneEnum.ProgramFiles) = KeystoneEnum.ProgramFiles
            mKeystoneLocations(KeystoneEnum.ProgramData) = KeystoneEnum.ProgramData

        End Sub

        Public Sub New(ByVal value As String, ByVal aceitVersion As String)
            mPath = value
            mAceitVersion = aceitVersion

        End Sub

        Public Property AceitVersion() As String
            Get
                Return Strings.AutoSelect(mAceitVersion, Runtime.GetAssemblyVersion)

            End Get
            Set(ByVal value As String)
                mAceitVersion = value

            End Set
        End Property

        Public Shared ReadOnly Property ExpandedPath(ByVal keystone As KeystoneEnum) As String
            Get
                Return ExpandedPath(keystone, Runtime.GetAssemblyVersion)
            End Get
        End Property

        Public Shared ReadOnly Property ExpandedPath(ByVal keystone As KeystoneEnum, ByVal aceitVersion As String) As String
            Get
                Return ExpandKeystones(KeystonePath(keystone, aceitVersion), aceitVersion)

            End Get
        End Property

        Public Shared Property KeystonePath(ByVal keystone As KeystoneEnum) As String
            Get
                Return KeystonePath(keystone, Runtime.GetAssemblyVersion)
            End Get
            Set(ByVal value As String)
                KeystonePath(keystone, Runtime.GetAssemblyVersion) = value
            End Set
        End Property

        ''' <summary>
        ''' The type of the value in the locations table picks the resolution branch. The result may
        ''' itself contain tokens, which ExpandKeystones handles in a later pass.
        ''' </summary>
        Public Shared Property KeystonePath(ByVal keystone As KeystoneEnum, ByVal aceitVersion As String) As String
            Get
                Log.Indent()
                Log.Append("Begin KeystonePath.KeystonePath({0}, {1})", keystone.ToString, aceitVersion)

                Dim path As String = Nothing
                Dim location As Object = mKeystoneLocations(keystone)

                If TypeOf (location) Is System.Environment.SpecialFolder Then
                    Log.Append("    TypeOf Location Is System.Environment.SpecialFolder = {0}", CType(location, System.Environment.SpecialFolder).ToString)
                    path = System.Environment.GetFolderPath(CType(location, System.Environment.SpecialFolder))

                ElseIf TypeOf (location) Is KeystoneEnum Then
                    Dim id As KeystoneEnum = CType(location, KeystoneEnum)
                    Log.Append("    TypeOf Location Is KeystoneEnum = {0}", id.ToString)

                    If id = KeystoneEnum.ProgramFiles Then
                        path = Files.GetProgramFilesPath()

                    ElseIf id = KeystoneEnum.ProgramData Then
                        path = Files.GetProgramDataPath()

                    End If

                ElseIf TypeOf (location) Is String Then
                    Log.Append("    TypeOf Location Is String = ""{0}""", CType(location, String))
                    ' The registry entry name is the token itself, read under this version's
                    ' file-location key in the default hives.
                    path = Registry.GetFileLocation(Util.Environment.Registry.GetRootKeys(TriState.Default), CType(location, String), aceitVersion)
                    ' A missing entry comes back as Nothing, which this comparison treats as equal
                    ' to an empty string, so both cases fall back to the defaults below.
                    If path = String.Empty Then
                        Log.Append("    Path = String.Empty [use default]")

                        If keystone = KeystoneEnum.AppRoot Then
                            path = Files.GetLocalPath
                        ElseIf keystone = KeystoneEnum.AppFilesRoot Then
                            ' The defaults are built from other tokens. For example, with version
                            ' 5.0 the App Files Root default is "<Program Data>" followed by a
                            ' fixed folder name and "\5.0", and that token is left for a later
                            ' expansion pass.
                            path = GetKeystoneName(KeystoneEnum.ProgramData) & "\ACEIT\" & aceitVersion
                        ElseIf keystone = KeystoneEnum.AppDataRoot Then
                            path = GetKeystoneName(KeystoneEnum.UserAppData) & "\ACEIT\" & aceitVersion
                        ElseIf keystone = KeystoneEnum.UserDataRoot Then
                            path = GetKeystoneName(KeystoneEnum.MyDocuments) & "\ACEIT Data"
                        ElseIf keystone = KeystoneEnum.WebSiteRoot Then
                            path = "http://www.vendor.example"

                        End If

                    End If

                End If

                Log.Append("Return KeystonePath.KeystonePath({0}) = ""{1}""", keystone.ToString, path)
                Log.Unindent()

                Return path

            End Get
            Set(ByVal value As String)
                Dim location As Object = mKeystoneLocations(keystone)
                ' Only registry-backed keystones can be changed. The value is stored under the
                ' token name for the given version, so the getter picks it up on the next read.
                If TypeOf (location) Is String Then
                    Registry.SetFileLocation(Util.Environment.Registry.GetRootKeys(TriState.Default), GetKeystoneName(keystone), aceitVersion, value)

                Else
                    Throw New EnvironmentException("Cannot set a system keystone's path.")

                End If
            End Set
        End Property

        Public Shared Function ExpandKeystones(ByVal path As String, ByVal aceitVersion As String) As String
            Return ExpandKeystones(path, 8, aceitVersion)

        End Function

        ''' <summary>
        ''' Each pass scans all keystone ids in enum order and replaces every case-insensitive
        ''' occurrence of each token. A replacement can bring in a token whose id was already
        ''' scanned, so any match triggers another pass, and maxDepth caps the number of passes (8
        ''' by default). A path with no tokens comes back unchanged after one scan.
        ''' </summary>
        Public Shared Function ExpandKeystones(ByVal path As String, ByVal maxDepth As Integer, ByVal aceitVersion As String) As String
            Dim match As Boolean = False

            For Each keystoneId As KeystoneEnum In System.Enum.GetValues(GetType(KeystoneEnum))
                Dim keystoneName As String = GetKeystoneName(keystoneId)

                If InStr(path, keystoneName, Compare:=CompareMethod.Text) > 0 Then
                    Dim expandedValue As String = KeystonePath(keystoneId, aceitVersion)

                    path = Replace(path, keystoneName, expandedValue, Compare:=CompareMethod.Text)
                    match = True

                End If
            Next

            If match Then
                ' Joining a folder that ends in "\" with a suffix such as "\DB" leaves a doubled
                ' separator, which is collapsed here. A leading pair that starts a share path is kept.
                If Left(path, 2) = "\\" Then
                    path = "\" & Replace(Mid(path, 2), "\\", "\")
                Else
                    path = Replace(path, "\\", "\")
                End If

                ' Example: "<App Data Root>\Settings" with no registry entry becomes "<User App
                ' Data>\…\5.0\Settings" in one pass. If that token's id was scanned earlier, the
                ' next pass turns it into the ApplicationData folder.
                If maxDepth > 1 Then
                    path = ExpandKeystones(path, maxDepth - 1, aceitVersion)

                End If
            End If

            Return path
        End Function

        Public Overloads Overrides Function ToString() As String
            Return ToString(False)
        End Function

        ''' <summary>
        ''' True returns the path with its tokens as stored, which suits writing it back to the
        ''' registry; False expands it for this instance's version.
        ''' </summary>
        Public Overloads Function ToString(ByVal leaveKeystones As Boolean) As String
            If leaveKeystones Then
                Return mPath

            Else
                Return ExpandKeystones(mPath, AceitVersion)

            End If
        End Function

        Private Shared mKeystoneNames As New Dictionary(Of KeystoneEnum, String)

        Private Shared mKeystoneLocations As New Dictionary(Of KeystoneEnum, Object)

        ''' <summary>
        ''' Option Compare Text makes this match case-insensitive. An unknown name falls through to
        ''' System, so a caller cannot tell it apart from "&lt;System&gt;".
        ''' </summary>
        Public Shared Function GetKeystoneId(ByVal name As String) As KeystoneEnum
            For Each keystone As KeyValuePair(Of KeystoneEnum, String) In mKeystoneNames
                If keystone.Value = name Then Return keystone.Key
            Next

            Return KeystoneEnum.System

        End Function

        ''' <summary>
        ''' Uses the dictionary indexer directly, so a keystone with no registered token raises
        ''' KeyNotFoundException.
        ''' </summary>
        Public Shared Function GetKeystoneName(ByVal keystone As KeystoneEnum) As String
            Return mKeystoneNames(keystone)

        End Function

    End Class

End Namespace
