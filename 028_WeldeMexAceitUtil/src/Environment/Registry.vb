' Builds registry key paths made of the software root, the vendor key, the product group and the
' version, then "File Locations" or "Database Options", and reads and writes file-location string
' values there. GetRootKeys picks which hives to use and in what order. GetFileLocation returns
' the first non-empty value across those hives, and SetFileLocation writes to the first hive that
' accepts the value. OpenSubKey opens every key in this class and turns any failure into an
' EnvironmentException, which the read paths catch and the write path passes on.
Option Compare Text

Namespace Environment
    ''' <summary>
    ''' Reads and writes product settings under the WeldeMex key, per group and per version, in the
    ''' chosen registry hives.
    ''' </summary>
    Public Class Registry

        Private Shared ReadOnly MappedSoftwareKey As String = "SOFTWARE\Wow6432Node"
        Private Shared ReadOnly SoftwareKey As String = "SOFTWARE"
        Public Shared Log As New Util.Log(Util.Log.ModeEnum.None)

        Public Shared Function GetSoftwarePath() As String
            Return GetSoftwarePath(Environment.Application.Use64BitResources)

        End Function

        ''' <summary>
        ''' A 64-bit process that must use 32-bit settings names the Wow6432Node key explicitly;
        ''' otherwise plain SOFTWARE is used.
        ''' </summary>
        Public Shared Function GetSoftwarePath(ByVal use64BitResources As Boolean) As String
            If Util.Runtime.Is64BitProcess AndAlso Not use64BitResources Then
                Return MappedSoftwareKey

            Else
                Return SoftwareKey

            End If

        End Function

        Public Shared Function GetTalnevioPath() As String
            Return GetTalnevioPath(String.Empty)

        End Function

        Public Shared Function GetTalnevioPath(ByVal subkey As String) As String
            Return Strings.AutoJoin("\", GetSoftwarePath, "WeldeMex", subkey)

        End Function

        Public Shared Function GetLicensePath() As String
            Return GetTalnevioPath("License")

        End Function

        Public Shared Function GetGroupName() As String
            ' The group name selects the key below WeldeMex, so ACEEL and ACEIT settings are kept
            ' apart.
            Return Strings.IIf(Environment.Application.LicenseGroup = Licenser.LicenseGroupEnum.Aceel, "ACEEL", "ACEIT")

        End Function

        ''' <summary>
        ''' Lists the version subkeys under the group key in LocalMachine only. A missing key or any
        ''' other failure yields Nothing rather than an empty array, so callers must check for it.
        ''' </summary>
        Public Shared Function GetAceitVersions() As String()
            Dim aceitKey As Microsoft.Win32.RegistryKey = Nothing

            Try
                aceitKey = OpenSubKey(My.Computer.Registry.LocalMachine, GetTalnevioPath(GetGroupName), False)
                Return aceitKey.GetSubKeyNames

            Catch ex As Exception
                Return Nothing

            Finally
                If aceitKey IsNot Nothing Then aceitKey.Close()

            End Try

        End Function

        Public Shared Function GetAceitPath() As String
            Return GetAceitPath(Runtime.GetAssemblyVersion)
        End Function

        Public Shared Function GetAceitPath(ByVal aceitVersion As String) As String
            Return Strings.AutoJoin("\", GetTalnevioPath(), GetGroupName, aceitVersion)
        End Function

        ''' <summary>
        ''' Example: in a 64-bit process using 32-bit resources, version 5.0 maps to
        ''' "SOFTWARE\Wow6432Node\" followed by the vendor key, the group name, "5.0" and "File
        ''' Locations".
        ''' </summary>
        Public Shared Function GetFileLocationsPath(ByVal aceitVersion As String) As String
            Return Strings.AutoJoin("\", GetAceitPath(aceitVersion), "File Locations")
        End Function

        Public Shared Function GetDatabaseOptionsPath(ByVal aceitVersion As String) As String
            Return Strings.AutoJoin("\", GetAceitPath(aceitVersion), "Database Options")
        End Function

        ''' <summary>
        ''' Under CurrentUser the mapped Wow6432Node segment is swapped for SOFTWARE, so the user
        ''' hive is addressed at its plain software path.
        ''' </summary>
        Public Shared Function OpenSubKey(ByVal parentKey As Microsoft.Win32.RegistryKey, ByVal keyPath As String, ByVal writable As Boolean) As Microsoft.Win32.RegistryKey
            If parentKey Is My.Computer.Registry.CurrentUser AndAlso
                InStr(keyPath, MappedSoftwareKey, Compare:=CompareMethod.Text) >= 0 Then
                keyPath = Replace(keyPath, MappedSoftwareKey, SoftwareKey, , , CompareMethod.Text)
            End If

            Dim key As Microsoft.Win32.RegistryKey = Nothing

            Try
                ' Writable access creates missing keys, while read access returns Nothing for a
                ' missing key. Exceptions from either call are swallowed, so every failure reaches
                ' the single throw below.
                If writable Then
                    key = parentKey.CreateSubKey(keyPath)

                Else
                    key = parentKey.OpenSubKey(keyPath, writable)

                End If

            Catch ex As Exception

            End Try

            ' The message says "read" or "read/write" depending on writable, and the error is
            ' marked critical.
            If key Is Nothing Then
                Throw New EnvironmentException(String.Format("Could not open the key '{0}' for read", keyPath) & Strings.IIf(writable, "/write", String.Empty) & " access.", Util.Exceptions.ErrorSeverityEnum.Critical)

            End If

            Return key

        End Function

        ''' <summary>
        ''' Root keys are tried in the order given, and the first non-empty value wins. A missing
        ''' key, a missing value or an empty string moves on to the next hive, and Nothing is
        ''' returned when no hive has a value.
        ''' </summary>
        Public Shared Function GetFileLocation(ByVal rootKeys() As Microsoft.Win32.RegistryKey, ByVal entry As String, ByVal aceitVersion As String) As String
            Log.Indent()
            Log.Append("Begin Registry.GetFileLocation(""{0}"", {1})", entry, aceitVersion)

            Dim result As String = Nothing

            For Each rootKey As Microsoft.Win32.RegistryKey In rootKeys
                Dim fileLocationsPath As String = GetFileLocationsPath(aceitVersion)
                Dim fileLocationsKey As Microsoft.Win32.RegistryKey = Nothing

                Try
                    Log.Append("    Registry.OpenSubKey({0}, ""{1}"", False)", rootKey.ToString, fileLocationsPath)
                    fileLocationsKey = OpenSubKey(rootKey, fileLocationsPath, False)

                    ' CStr of a missing value gives Nothing, which compares equal to String.Empty
                    ' below and is skipped.
                    Dim value As String = CStr(fileLocationsKey.GetValue(entry))
                    Log.Append("        FileLocationsKey.GetValue(""{0}"") = ""{1}""", entry, value)

                    If value <> String.Empty Then
                        result = value
                        Exit For

                    End If

                Catch ex As Exception

                Finally
                    ' Closing in Finally releases the handle even when GetValue threw after the
                    ' key was opened.
                    If fileLocationsKey IsNot Nothing Then
                        Log.Append("    FileLocationsKey.Close()")
                        fileLocationsKey.Close()

                    End If

                End Try

            Next

            Log.Append("Return Registry.GetFileLocation({0}) = ""{1}""", entry, result)
            Log.Unindent()

            Return result

        End Function

        Public Shared Sub SetFileLocation(ByVal rootKeys() As Microsoft.Win32.RegistryKey, ByVal entry As String, ByVal aceitVersion As String, ByVal value As String)
            Dim fileLocationsKey As Microsoft.Win32.RegistryKey
            Dim lastError As Exception = Nothing

            For Each rootKey As Microsoft.Win32.RegistryKey In rootKeys
                fileLocationsKey = Nothing

                Try
                    fileLocationsKey = OpenSubKey(rootKey, GetFileLocationsPath(aceitVersion), True)
                    fileLocationsKey.SetValue(entry, value)
                    ' Clears a failure from an earlier hive, so a later successful write does not
                    ' raise it.
                    lastError = Nothing

                    ' The loop stops at the first root key written. If every write fails, nothing
                    ' is stored and the last error is raised.
                    Exit For

                Catch ex As Exception
                    lastError = ex

                Finally
                    If fileLocationsKey IsNot Nothing Then fileLocationsKey.Close()

                End Try

            Next

            If lastError IsNot Nothing Then Throw lastError

        End Sub

        ''' <summary>
        ''' True uses only LocalMachine, False only CurrentUser, and Default uses both with
        ''' CurrentUser first. Per-user values therefore shadow machine-wide ones when reading, and
        ''' writes try the user hive first.
        ''' </summary>
        Public Shared Function GetRootKeys(ByVal localMachine As TriState) As Microsoft.Win32.RegistryKey()
            If localMachine = TriState.True Then
                Dim rootKeys(0) As Microsoft.Win32.RegistryKey
                rootKeys(0) = My.Computer.Registry.LocalMachine
                Return rootKeys

            ElseIf localMachine = TriState.False Then
                Dim rootKeys(0) As Microsoft.Win32.RegistryKey
                rootKeys(0) = My.Computer.Registry.CurrentUser
                Return rootKeys

            Else
                Dim rootKeys(1) As Microsoft.Win32.RegistryKey
                rootKeys(0) = My.Computer.Registry.CurrentUser
                rootKeys(1) = My.Computer.Registry.LocalMachine
                Return rootKeys

            End If

        End Function

    End Class

End Namespace
