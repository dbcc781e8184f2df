Option Compare Text

Namespace Environment
    ''' <summary>Defines the structure of the ACEIT file locations that are stored in the registry.</summary>
    Public Class FileLocations

        ''' <summary>
        ''' All members are shared. The private constructor keeps the class from being instantiated.
        ''' </summary>
        Private Sub New()

        End Sub

        Public Shared Log As New Util.Log(Util.Log.ModeEnum.None)

        ''' <summary>Returns the Path for the specified FileLocationEnum for the current version of ACEIT.</summary>
        Public Shared ReadOnly Property Path(ByVal location As FileLocationEnum) As String
            Get
                Return Path(location, Util.Runtime.GetAssemblyVersion)
            End Get
        End Property

        ''' <summary>Returns the Path for the specified FileLocationEnum for the specified version of ACEIT.</summary>
        Public Shared ReadOnly Property Path(ByVal location As FileLocationEnum, ByVal aceitVersion As String) As String
            Get
                ' Each getter indents on entry and unindents before returning, so the Indent and
                ' Unindent calls must stay paired on every path.
                FileLocations.Log.Indent()
                FileLocations.Log.Append("Begin FileLocations.Path({0}, {1})", location.ToString, aceitVersion)

                ' This stays Nothing only when no keystone is found. That happens for a version
                ' other than the running one that has no registry entry, so callers must allow for
                ' Nothing.
                Dim value As String = Nothing
                Dim locationKeystone As Util.Environment.KeystonePath = FileLocations.Keystone(location, aceitVersion, TriState.Default)
                If locationKeystone IsNot Nothing Then
                    FileLocations.Log.Append("    Value = KeystonePath.ToString")
                    ' ToString() expands the keystone tokens into a real folder. For example,
                    ' "<App Root>\Help" becomes the resolved application folder plus "\Help".
                    value = locationKeystone.ToString

                Else
                    FileLocations.Log.Append("    KeystonePath Is Nothing")

                End If

                FileLocations.Log.Append("Return FileLocations.Path({0} = ""{1}""", location.ToString, value)
                FileLocations.Log.Unindent()

                Return value

            End Get
        End Property

        ''' <summary>Returns the Keystone for the specified FileLocationEnum for the current version of ACEIT.</summary>
        Public Shared Property Keystone(ByVal location As FileLocationEnum) As Util.Environment.KeystonePath
            Get
                Return Keystone(location, Runtime.GetAssemblyVersion, TriState.Default)

            End Get
            Set(ByVal value As Util.Environment.KeystonePath)
                Keystone(location, Runtime.GetAssemblyVersion, TriState.Default) = value

            End Set
        End Property

        ''' <summary>Returns the Keystone for the specified FileLocationEnum for the specified version of ACEIT.</summary>
        Public Shared Property Keystone(ByVal location As FileLocationEnum, ByVal aceitVersion As String) As Util.Environment.KeystonePath
            Get
                Return Keystone(location, aceitVersion, TriState.Default)

            End Get
            Set(ByVal value As Util.Environment.KeystonePath)
                Keystone(location, aceitVersion, TriState.Default) = value

            End Set
        End Property

        ''' <summary>Returns the Keystone for the specified FileLocationEnum for the specified version of ACEIT on the specified computer.</summary>
        Public Shared Property Keystone(ByVal location As FileLocationEnum, ByVal aceitVersion As String, ByVal localMachine As TriState) As Util.Environment.KeystonePath
            Get
                FileLocations.Log.Indent()
                FileLocations.Log.Append("Begin FileLocations.Keystone({0}, {1})", location.ToString, aceitVersion)

                Dim result As KeystonePath = Nothing

                ' With TriState.Default the current user is read before the local machine, so a
                ' per-user entry overrides a machine-wide one. An empty stored value counts as
                ' absent.
                Dim locationPath As String = Registry.GetFileLocation(Util.Environment.Registry.GetRootKeys(localMachine), mFileLocationKeyName(location), aceitVersion)
                If locationPath IsNot Nothing Then
                    FileLocations.Log.Append("    KeystonePath = New KeystonePath(""{0}"", {1})", locationPath, aceitVersion)
                    result = New KeystonePath(locationPath, aceitVersion)

                ElseIf aceitVersion = Runtime.GetAssemblyVersion Then
                    FileLocations.Log.Append("    KeystonePath = DefaultFileLocation({0}, {1})", location.ToString, aceitVersion)
                    result = FileLocations.DefaultFileLocation(location, aceitVersion)

                Else
                    FileLocations.Log.Append("    KeystonePath = Nothing [version = '{0}']", aceitVersion)

                End If

                FileLocations.Log.Append("Return FileLocations.Keystone({0})", location.ToString)
                FileLocations.Log.Unindent()

                Return result

            End Get
            Set(ByVal value As Util.Environment.KeystonePath)
                Dim locationPath As String = String.Empty
                ' ToString(True) stores the unexpanded tokens, so the entry keeps following
                ' whatever folder a token resolves to. Nothing is written as an empty string,
                ' which the getter treats as unset.
                If value IsNot Nothing Then locationPath = value.ToString(True)

                ' With TriState.Default the write goes to the current user and reaches the local
                ' machine only if that write fails. Failures are not reported.
                Registry.SetFileLocation(Util.Environment.Registry.GetRootKeys(localMachine), mFileLocationKeyName(location), aceitVersion, locationPath)
            End Set
        End Property

        ''' <summary>
        ''' Every FileLocationEnum value needs an entry here and in mFileLocationKeyName. A missing
        ''' entry makes Keystone or DefaultFileLocation throw KeyNotFoundException.
        ''' </summary>
        Private Shared mDefaultFileLocations As New Dictionary(Of FileLocationEnum, String)

        ''' <summary>Returns a valid but most likely non-existent Keystone for the specified FileLocationEnum for the current version of ACEIT.</summary>
        Public Shared ReadOnly Property DefaultFileLocation(ByVal location As FileLocationEnum) As Util.Environment.KeystonePath
            Get
                Return DefaultFileLocation(location, Runtime.GetAssemblyVersion)

            End Get
        End Property

        ''' <summary>Returns a valid but most likely non-existent Keystone for the specified FileLocationEnum for the specified version of ACEIT.</summary>
        Public Shared ReadOnly Property DefaultFileLocation(ByVal location As FileLocationEnum, ByVal aceitVersion As String) As Util.Environment.KeystonePath
            Get
                ' For CustomSharedDb, SupportUrl and UpdatesUrl the stored default is Nothing, so
                ' the returned KeystonePath carries no path.
                Return New KeystonePath(mDefaultFileLocations(location), aceitVersion)

            End Get
        End Property

        ''' <summary>Returns the full file path for the specified file name located within the specified file location.</summary>
        ''' <param name="fileName">The name of the file whose full path is to be returned.</param>
        ''' <param name="locations">An array of file locations in which to look for this file (in the order of the array).</param>
        ''' <returns>The full path of the file given the specified ACEIT file locations.</returns>
        ''' <remarks>If an empty string is returned, then the file was not found in the specified locations.  If a non-empty string is returned,
        ''' then the file was found at that path in the specified locations.</remarks>
        Public Shared Function GetQualifiedFileName(ByVal fileName As String, ByVal ParamArray locations() As FileLocationEnum) As String
            ' A name that already includes a folder is only checked for existence, and the
            ' locations argument is ignored.
            If Files.GetPath(fileName) <> String.Empty Then
                ' File name has a path with it...
                If IO.File.Exists(fileName) Then
                    ' Does the file exist?
                    Return fileName

                Else
                    ' The file does not exist...
                    Return String.Empty

                End If

            Else
                ' File name has no path included...
                If locations IsNot Nothing AndAlso locations.Length > 0 Then
                    ' Get the file name for each specified location in the argument array
                    For Each location As FileLocationEnum In locations
                        ' What is the path to the file location?
                        Dim locationPath As String = FileLocations.Path(location)

                        ' Join the name of the file and the path to that location
                        Dim fullName As String = Files.JoinNameAndPath(locationPath, fileName)

                        ' Does the file exist?
                        If IO.File.Exists(fullName) Then Return fullName
                    Next

                    ' The file was not found
                    Return String.Empty

                End If

            End If

            Return String.Empty

        End Function

        ''' <summary>
        ''' These are the registry value names under the version's "File Locations" key, one per
        ''' FileLocationEnum value.
        ''' </summary>
        Private Shared mFileLocationKeyName As New Dictionary(Of FileLocationEnum, String)

        ''' <summary>
        ''' Add throws on a duplicate key. That would fail the type initializer and leave every
        ''' member of this class unusable.
        ''' </summary>
        Shared Sub New()
            ' Defaults keep their keystone tokens and are resolved only when read, against the
            ' version asked for. For example, "<App Files Root>\DB" resolves differently for each
            ' version.
            mDefaultFileLocations.Add(FileLocationEnum.AppRoot, KeystonePath.GetKeystoneName(KeystoneEnum.AppRoot))
            mDefaultFileLocations.Add(FileLocationEnum.Help, KeystonePath.GetKeystoneName(KeystoneEnum.AppRoot) & "\Help")
            mDefaultFileLocations.Add(FileLocationEnum.Images, KeystonePath.GetKeystoneName(KeystoneEnum.AppRoot) & "\Images")
            mDefaultFileLocations.Add(FileLocationEnum.Examples, KeystonePath.GetKeystoneName(KeystoneEnum.AppRoot) & "\Examples")
            mDefaultFileLocations.Add(FileLocationEnum.PlugIns, KeystonePath.GetKeystoneName(KeystoneEnum.AppRoot) & "\PlugIns")
            mDefaultFileLocations.Add(FileLocationEnum.LicenseAgreements, KeystonePath.GetKeystoneName(KeystoneEnum.AppRoot) & "\Licenses")
            ' SystemDictionary defaults to the application folder itself, the same as AppRoot.
            mDefaultFileLocations.Add(FileLocationEnum.SystemDictionary, KeystonePath.GetKeystoneName(KeystoneEnum.AppRoot))

            mDefaultFileLocations.Add(FileLocationEnum.Database, KeystonePath.GetKeystoneName(KeystoneEnum.AppFilesRoot) & "\DB")
            mDefaultFileLocations.Add(FileLocationEnum.Template, KeystonePath.GetKeystoneName(KeystoneEnum.AppFilesRoot) & "\Templates")
            mDefaultFileLocations.Add(FileLocationEnum.Libraries, KeystonePath.GetKeystoneName(KeystoneEnum.AppFilesRoot) & "\Library")
            mDefaultFileLocations.Add(FileLocationEnum.CustomDictionary, KeystonePath.GetKeystoneName(KeystoneEnum.AppDataRoot))

            mDefaultFileLocations.Add(FileLocationEnum.UserSettings, KeystonePath.GetKeystoneName(KeystoneEnum.AppDataRoot) & "\Settings")
            mDefaultFileLocations.Add(FileLocationEnum.WriteFile, KeystonePath.GetKeystoneName(KeystoneEnum.AppDataRoot) & "\Databases")

            mDefaultFileLocations.Add(FileLocationEnum.Sessions, KeystonePath.GetKeystoneName(KeystoneEnum.UserDataRoot) & "\Sessions")
            ' Custom and UserLibraries share the same default folder but are stored under
            ' different registry names, so they can differ once either one is set.
            mDefaultFileLocations.Add(FileLocationEnum.Custom, KeystonePath.GetKeystoneName(KeystoneEnum.UserDataRoot) & "\Libraries")
            mDefaultFileLocations.Add(FileLocationEnum.UserLibraries, KeystonePath.GetKeystoneName(KeystoneEnum.UserDataRoot) & "\Libraries")
            mDefaultFileLocations.Add(FileLocationEnum.UserTemplates, KeystonePath.GetKeystoneName(KeystoneEnum.UserDataRoot) & "\Templates")
            mDefaultFileLocations.Add(FileLocationEnum.AcdbDatapath, KeystonePath.GetKeystoneName(KeystoneEnum.UserDataRoot) & "\ACDB Data")
            mDefaultFileLocations.Add(FileLocationEnum.UserQueries, KeystonePath.GetKeystoneName(KeystoneEnum.UserDataRoot) & "\Queries")

            mDefaultFileLocations.Add(FileLocationEnum.CommonRoot, KeystonePath.GetKeystoneName(KeystoneEnum.CommonProgramFiles) & "\Talnevio Shared")

            ' These three have no default folder and have a value only when set in the registry.
            mDefaultFileLocations.Add(FileLocationEnum.CustomSharedDb, Nothing)

            mDefaultFileLocations.Add(FileLocationEnum.SupportUrl, Nothing)
            mDefaultFileLocations.Add(FileLocationEnum.UpdatesUrl, Nothing)

            mFileLocationKeyName.Add(FileLocationEnum.AcdbDatapath, "ACDBDataPath")
            mFileLocationKeyName.Add(FileLocationEnum.AppRoot, "ExecutablePath")
            mFileLocationKeyName.Add(FileLocationEnum.Custom, "CustomLocalDatabasePath")
            mFileLocationKeyName.Add(FileLocationEnum.CustomSharedDb, "CustomSharedDatabasePath")
            mFileLocationKeyName.Add(FileLocationEnum.CustomDictionary, "CustomDictionaryPath")
            mFileLocationKeyName.Add(FileLocationEnum.Database, "SystemDatabasePath")
            mFileLocationKeyName.Add(FileLocationEnum.Help, "HelpPath")
            mFileLocationKeyName.Add(FileLocationEnum.Images, "ImagesPath")
            mFileLocationKeyName.Add(FileLocationEnum.Sessions, "UserDataPath")
            mFileLocationKeyName.Add(FileLocationEnum.SystemDictionary, "SystemDictionaryPath")
            mFileLocationKeyName.Add(FileLocationEnum.UserSettings, "AppSettingsPath")
            mFileLocationKeyName.Add(FileLocationEnum.WriteFile, "CustomWriteFilesPath")
            mFileLocationKeyName.Add(FileLocationEnum.Template, "SystemTemplatePath")
            mFileLocationKeyName.Add(FileLocationEnum.LicenseAgreements, "LicenseAgreementsPath")
            mFileLocationKeyName.Add(FileLocationEnum.UserTemplates, "UserTemplatePath")
            mFileLocationKeyName.Add(FileLocationEnum.Examples, "SystemExamplesPath")
            mFileLocationKeyName.Add(FileLocationEnum.Libraries, "SystemLibraryPath")
            mFileLocationKeyName.Add(FileLocationEnum.PlugIns, "PlugInPath")
            mFileLocationKeyName.Add(FileLocationEnum.UserLibraries, "UserLibraryPath")
            mFileLocationKeyName.Add(FileLocationEnum.UserQueries, "UserQueriesPath")

            mFileLocationKeyName.Add(FileLocationEnum.SupportUrl, "SupportUrl")
            mFileLocationKeyName.Add(FileLocationEnum.UpdatesUrl, "UpdatesUrl")

            mFileLocationKeyName.Add(FileLocationEnum.CommonRoot, "CommonPath")

        End Sub

    End Class

End Namespace
