' Gives COM callers access to the Aceit.Util environment, licensing and file-location services
' through IEnvironment, and catches most exceptions so they don't reach the caller.
' CheckMinimumRequirements is the main entry point. It turns an integer application id into
' license groups and validates the license. Then, for some ids, it copies demo databases or checks
' whether the user can write to key folders. InitializeUser and the demo-database copy both follow
' the same pattern: they copy template files from the Database location into user locations, and
' the existing files decide what is copied.
Option Compare Text

Imports Aceit = WeldeMex.Aceit
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Environment


Namespace Legacy

    ''' <summary>
    ''' COM-visible equivalent to the Aceit.Util namespace Environment class.
    ''' Only used by COM clients such as AES.
    ''' </summary>
    <ComVisible(True)> _
    <Guid("C199FAB6-D353-479F-B56D-DD89BF8BF92A")> _
    <ProgId("AceitUtil75.LegacyEnvironment")> _
    Public Class Environment
        Implements IEnvironment

        ''' <summary>
        ''' Members take the values 0 to 11 in declared order (Ace = 0, POST = 11).
        ''' CheckMinimumRequirements compares the caller's raw integer against them, so reordering
        ''' or inserting a member changes which caller ids map to which license groups.
        ''' </summary>
        Private Enum ApplicationIdEnum
            Ace
            AcdbDdk
            AcdbRw
            AceitAdmin
            AES
            Aim
            Costat
            CostatClassic
            Executive
            InflationEditor
            InflationUtility
            POST
        End Enum

        ''' <summary>
        ''' Queue used to collect folders for permission checks, so that each folder is checked only
        ''' once.
        ''' </summary>
        Private Class PathQueue
            Inherits Queue(Of String)

            ''' <summary>
            ''' Returns True when the path is added. Returns False for an empty path or one that
            ''' FindCaseInsensitive already finds in the queue; enqueueing the same folder twice
            ''' gives True, then False. Because this is Overloads rather than Overrides, the check
            ''' only applies when the call is made through a PathQueue reference.
            ''' </summary>
            Public Overloads Function Enqueue(ByVal path As String) As Boolean
                If (path <> String.Empty) AndAlso Strings.FindCaseInsensitive(Me.ToArray(), path) < 0 Then
                    MyBase.Enqueue(path)
                    Return True
                End If

                Return False
            End Function
        End Class

        ''' <summary>
        ''' Runs once, before the class is first used, and gives the shared application title a
        ''' default value when none has been set.
        ''' </summary>
        Shared Sub New()
            If Aceit.Util.Environment.Application.Title = String.Empty Then
                Aceit.Util.Environment.Application.Title = "ACEIT"
            End If
        End Sub

        ''' <summary>
        ''' Errors from building or showing the license are displayed here and are not passed back
        ''' to the COM caller.
        ''' </summary>
        Public Sub DisplayLicenseAgreement(ByVal licenseString As String) Implements IEnvironment.DisplayLicenseAgreement
            Try
                Dim newLicense As Aceit.Licenser.License = New Aceit.Licenser.License(licenseString, True)

                If newLicense IsNot Nothing Then
                    newLicense.DisplayAgreement()
                End If
            Catch ex As Exception
                Aceit.Util.Exceptions.Exception.Display(ex)
            End Try
        End Sub

        ''' <summary>
        ''' The path and name are joined before the call. CType rounds the Single duration to the
        ''' nearest Integer, with halves going to even, so 2.5 gives 2 and 3.5 gives 4. Any failure
        ''' returns False instead of throwing.
        ''' </summary>
        Public Function DisplaySplash(ByVal imageName As String, Optional ByVal imagePath As String = "", Optional ByVal durationInSeconds As Single = 3) As Boolean Implements IEnvironment.DisplaySplash
            Try
                Drawing.Images.ShowSplash(Files.JoinNameAndPath(imagePath, imageName), CType(durationInSeconds, Integer), True)
                Return True
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' An empty version falls back to the current application's version. The result is the
        ''' Keystone path's text, or an empty string when no Keystone exists. After an exception is
        ''' displayed, the function returns Nothing.
        ''' </summary>
        Public Function GetFileLocation(ByVal location As Aceit.Util.Environment.FileLocationEnum, Optional ByVal showKeystones As Boolean = False, Optional ByVal aceitVersion As String = "") As String Implements IEnvironment.GetFileLocation
            Try
                If aceitVersion = String.Empty Then
                    aceitVersion = Aceit.Util.Environment.Application.AceitVersion
                End If

                Dim key As KeystonePath = FileLocations.Keystone(location, aceitVersion)

                If key IsNot Nothing Then
                    Return key.ToString(showKeystones)
                End If

                Return String.Empty
            Catch ex As Exception
                Aceit.Util.Exceptions.Exception.Display(ex)
            End Try
        End Function

        ''' <summary>
        ''' Returns the license text on success. Returns an empty string when no license validates.
        ''' Returns Nothing when the Ace folder checks find problems, or when any exception occurs.
        ''' </summary>
        Public Function CheckMinimumRequirements(ByVal applicationId As Integer, Optional ByVal isSilent As Boolean = True) As String Implements IEnvironment.CheckMinimumRequirements
            Try
                Dim groups As List(Of Licenser.LicenseGroupEnum) = New List(Of Licenser.LicenseGroupEnum)

                ' There is no Case Else, so an unknown id leaves the group list empty, and
                ' Validate is still called with it.
                Select Case applicationId
                    Case ApplicationIdEnum.Ace, ApplicationIdEnum.AcdbDdk, ApplicationIdEnum.AcdbRw
                        groups.Add(Licenser.LicenseGroupEnum.PC)
                    Case ApplicationIdEnum.AceitAdmin, ApplicationIdEnum.AES, ApplicationIdEnum.Executive, ApplicationIdEnum.POST
                        groups.Add(Licenser.LicenseGroupEnum.PC)
                        groups.Add(Licenser.LicenseGroupEnum.SQL)
                    Case ApplicationIdEnum.Costat, ApplicationIdEnum.CostatClassic
                        groups.Add(Licenser.LicenseGroupEnum.PC)
                        groups.Add(Licenser.LicenseGroupEnum.DIR)
                    Case Legacy.Environment.ApplicationIdEnum.Aim
                        groups.Add(Licenser.LicenseGroupEnum.PC)
                        groups.Add(Licenser.LicenseGroupEnum.DIR)
                        groups.Add(Licenser.LicenseGroupEnum.OTHER)
                    Case Legacy.Environment.ApplicationIdEnum.InflationEditor
                        groups.Add(Licenser.LicenseGroupEnum.PC)
                        groups.Add(Licenser.LicenseGroupEnum.OTHER)
                        groups.Add(Licenser.LicenseGroupEnum.DIR)
                    Case Legacy.Environment.ApplicationIdEnum.InflationUtility
                        groups.Add(Licenser.LicenseGroupEnum.OTHER)
                        groups.Add(Licenser.LicenseGroupEnum.PC)
                End Select

                Dim currentLicense As Aceit.Licenser.License = Licenser.License.Validate(isSilent, groups.ToArray)

                If currentLicense Is Nothing Then
                    ' No license file was found
                    Return String.Empty
                End If

                ' Failures in InstallDemoDb are caught inside it, so a missing or failed demo
                ' folder never affects the returned license.
                If applicationId = Legacy.Environment.ApplicationIdEnum.AcdbDdk OrElse _
                    applicationId = Legacy.Environment.ApplicationIdEnum.AcdbRw Then
                    ' Attempt to install demo folders on startup
                    For Each dbName As String In New String() {"Automobile", "COTS Electronics", "Computer Systems"}
                        InstallDemoDb("ACDB Demo " & dbName)
                    Next
                End If

                If applicationId = Legacy.Environment.ApplicationIdEnum.Ace Then
                    ' Test the permissions of user, database directories.
                    Dim paths As PathQueue = New PathQueue

                    ' Begin with the paths that ACE will alter
                    For Each location As FileLocationEnum In New FileLocationEnum() { _
                        FileLocationEnum.Sessions, _
                        FileLocationEnum.UserLibraries, _
                        FileLocationEnum.UserTemplates}
                        ' Finds the nearest existing ancestor of each folder. For example, if only
                        ' C:\Users\x exists under C:\Users\x\ACE\Sessions, the loop steps up to
                        ' C:\Users\x\ACE and then to C:\Users\x, and that folder is the one
                        ' tested.
                        Dim path As String = Files.StripPathSeaprator(FileLocations.Path(location))

                        Dim current As String = path

                        ' If no ancestor exists, current ends up empty, and PathQueue.Enqueue
                        ' ignores the empty path.
                        While (current <> String.Empty) AndAlso Not IO.Directory.Exists(current)
                            Dim name As String = Files.GetName(current)
                            Dim parent As String = Files.StripPathSeaprator(Files.GetPath(current))

                            current = parent
                        End While

                        ' Folders that share an existing ancestor collapse into one queued entry.
                        paths.Enqueue(current)
                    Next

                    Dim exception As LoggedException = New LoggedException("ACE", Exceptions.ErrorSeverityEnum.Unexpected)

                    For Each path As String In paths
                        Dim [error] As String = Nothing

                        ' Write access is tested first. Only when it fails is listing tried, which
                        ' separates a read-only folder from one that can't be accessed at all. An
                        ' exception's message becomes the log entry.
                        Try
                            If Not Files.CanWriteFiles(path) Then
                                If Files.CanListFiles(path) Then
                                    [error] = String.Format("'{0}' has read access, but no write permission.", path)
                                Else
                                    [error] = String.Format("'{0}' cannot be accessed.", path)
                                End If
                            End If
                        Catch ex As Exception
                            [error] = ex.Message
                        End Try

                        If ([error] <> String.Empty) Then
                            exception.AddLogEntry([error])
                        End If
                    Next

                    ' Any logged entry makes the function return Nothing, even when isSilent
                    ' suppresses the dialog.
                    If exception.LogEntryCount > 0 Then
                        ' Display remaining errors
                        If Not isSilent Then
                            Dim msg As String = "You do not have sufficient rights to the following locations. Please contact your network administrator for assistance."
                            Dim form As Exceptions.ErrorLogForm = New Exceptions.ErrorLogForm(exception, msg, False)
                            form.ShowDialog()
                            form.Dispose()
                            form = Nothing
                        End If

                        Return Nothing
                    End If
                End If

                Return currentLicense.ToString
            Catch ex As Exception
                ' After a silent failure, nothing is shown and the function returns Nothing.
                If Not isSilent Then
                    Aceit.Util.Exceptions.Exception.Display(ex)
                End If
            End Try
        End Function

        ''' <summary>
        ''' Copies custom.zip.init and custom.dct.init from the Database location into the user's
        ''' libraries and custom dictionary locations, when those targets are missing or empty.
        ''' </summary>
        Public Sub InitializeUser() Implements IEnvironment.InitializeUser
            InstallUserFile(FileLocationEnum.UserLibraries, "custom.zip")
            InstallUserFile(FileLocationEnum.CustomDictionary, "custom.dct")
        End Sub

        ''' <summary>
        ''' CreateDirectory also creates missing parent folders and succeeds when the folder already
        ''' exists. Only an exception gives False.
        ''' </summary>
        Public Function CreateFolder(ByVal folderPath As String) As Boolean Implements IEnvironment.CreateFolder
            Try
                IO.Directory.CreateDirectory(folderPath)
                Return True
            Catch
                Return False
            End Try
        End Function

        Private Sub InstallUserFile(ByVal targetLocation As FileLocationEnum, ByVal targetName As String)
            ' The source is the target name plus ".init" in the Database location; for example,
            ' custom.dct comes from custom.dct.init.
            InstallUserFile(targetLocation, targetName, FileLocationEnum.Database, targetName & ".init")
        End Sub

        Private Sub InstallUserFile(ByVal targetLocation As FileLocationEnum, ByVal targetName As String, _
                ByVal sourceLocation As FileLocationEnum, ByVal sourceName As String)
            Try
                Dim sourceFile As String = IO.Path.Combine(FileLocations.Path(sourceLocation), sourceName)
                Dim targetPath As String = FileLocations.Path(targetLocation)

                ' Nothing happens when the source file is missing or the target location is not
                ' configured.
                If IO.File.Exists(sourceFile) AndAlso targetPath <> String.Empty Then
                    If Not IO.Directory.Exists(targetPath) Then
                        IO.Directory.CreateDirectory(targetPath)
                    End If

                    Dim targetFile As String = IO.Path.Combine(targetPath, targetName)
                    Dim info As IO.FileInfo = New IO.FileInfo(targetFile)

                    ' Do not install if a non-empty file of equal name is present
                    If info.Exists AndAlso info.Length = 0 Then
                        ' A zero-length file indicates the file is invalid
                        IO.File.Copy(sourceFile, targetFile, True)
                    ElseIf Not info.Exists Then
                        ' An existing non-empty file is left alone. A zero-length file is
                        ' overwritten, and a missing file is copied without overwrite. All errors
                        ' in this method are swallowed.
                        IO.File.Copy(sourceFile, targetFile, False)
                    End If
                End If
            Catch ex As Exception
                ' Do nothing
            End Try
        End Sub

        Private Function InstallDemoDb(ByVal name As String) As Boolean
            Try
                ' Copies Database\<name> into AcdbDatapath\<name>. Any exception gives False.
                Dim sourceFolder As String = IO.Path.Combine(FileLocations.Path(FileLocationEnum.Database), name)
                Dim targetFolder As String = IO.Path.Combine(FileLocations.Path(FileLocationEnum.AcdbDatapath), name)

                CopyFolder(sourceFolder, targetFolder)

                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Private Sub CopyFolder(ByVal sourcePath As String, ByVal targetPath As String)
            ' Copying only happens when the target folder is absent. An existing folder is never
            ' refreshed or merged, even if it is incomplete.
            If Not IO.Directory.Exists(targetPath) Then
                IO.Directory.CreateDirectory(targetPath)

                Try
                    For Each sourceFile As String In IO.Directory.GetFiles(sourcePath)
                        IO.File.Copy(sourceFile, IO.Path.Combine(targetPath, IO.Path.GetFileName(sourceFile)))
                    Next

                    For Each sourceDir As String In IO.Directory.GetDirectories(sourcePath)
                        CopyFolder(sourceDir, IO.Path.Combine(targetPath, IO.Path.GetFileName(sourceDir)))
                    Next
                Catch
                    ' Removes the partly copied tree and rethrows, so the target stays absent and
                    ' a later call tries the full copy again. Each recursion level cleans up its
                    ' own folder before the outer level deletes the rest.
                    IO.Directory.Delete(targetPath, True)
                    Throw
                End Try
            End If
        End Sub

    End Class

End Namespace
