' Ensures that a ".wrt" file exists beside each ".cdb" database and is newer than the install time
' recorded in Databases.ini. If the ".wrt" file is stale or creation is forced, it deletes the
' file and launches dbwrite.exe hidden to rebuild it, then polls until the file appears or the
' timeout passes. Each constructor records the name in a shared list and runs Update at once; the
' overloaded constructors then run Update a second time with their own timeout or force flag.
' Every Update overload funnels into the two-argument form, which defaults to a 10-second timeout
' and no forced creation.
Option Compare Text

Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Environment

Namespace Legacy
  Public Class WriteFile
    Private mFileName As String = Nothing
    ''' <summary>
    ''' Shared by all instances: every name passed to any constructor is added, duplicates included,
    ''' and the list is never cleared.
    ''' </summary>
    Private Shared mFileNames As New Generic.List(Of String)
    Public Shared Function GetWriteFileNames() As Generic.List(Of String)
      ' Hands out a new list so callers cannot alter the shared one.
      Return New Generic.List(Of String)(mFileNames)
    End Function

    '___________________________________________________________________________
    Public Sub New(ByVal writeFileName As String)
      mFileName = writeFileName
      mFileNames.Add(writeFileName)
      Update()
    End Sub
    Public Sub New(ByVal writeFileName As String, ByVal timeOut As Double)
      Me.New(writeFileName)
      Update(timeOut)
    End Sub
    Public Sub New(ByVal writeFileName As String, ByVal forceCreation As Boolean)
      Me.New(writeFileName)
      Update(forceCreation)
    End Sub
    Public Sub New(ByVal writeFileName As String, ByVal timeOut As Double, ByVal forceCreation As Boolean)
      Me.New(writeFileName)
      Update(timeOut, forceCreation)
    End Sub
    '___________________________________________________________________________
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", SetLastError:=True)> _
    Private Shared Function GetPrivateProfileString(ByVal lpAppName As String, _
        ByVal lpKeyName As String, ByVal lpDefault As String, _
        ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, _
        ByVal lpFileName As String) As Integer
    End Function

    '___________________________________________________________________________
    Public ReadOnly Property FileName() As String
      Get
        Return mFileName
      End Get
    End Property

    Public Function Update() As Boolean
      Return Update(False)
    End Function
    Public Function Update(ByVal forceCreation As Boolean) As Boolean
      Return Update(10, forceCreation)
    End Function
    Public Function Update(ByVal timeOut As Double) As Boolean
      Return Update(timeOut, False)
    End Function
    '___________________________________________________________________________
    Public Function Update(ByVal timeOut As Double, ByVal forceCreation As Boolean) As Boolean
      Try
        'File Locations
        Dim dbLoc As String = FileLocations.Path(FileLocationEnum.Database)
        Dim wrtLoc As String = FileLocations.Path(FileLocationEnum.WriteFile)

        ' Both paths share the base name, so a name of "Parts" pairs "Parts.cdb" in the database
        ' folder with "Parts.wrt" in the write folder.
        Dim wrtFile As String = Strings.AutoJoin(Path.DirectorySeparatorChar, wrtLoc, mFileName + ".wrt")
        Dim cdbFile As String = Strings.AutoJoin(Path.DirectorySeparatorChar, dbLoc, mFileName + ".cdb")

        Dim installFile As String = Strings.AutoJoin(Path.DirectorySeparatorChar, dbLoc, "Databases.ini")

        'File Checks
        If File.Exists(cdbFile) Then
          If File.Exists(wrtFile) Then
            'Check if the write file is up to date.
            'We do this by comparing its creation date with the Install Date in Databases.ini
            Dim bUpToDate As Boolean = False

            ' Forcing creation skips the date check, so bUpToDate stays False and the existing
            ' file is deleted and rebuilt.
            If Not forceCreation Then
              Dim sbInstallDateTime As New StringBuilder(255)
              GetPrivateProfileString("Installation", "InstallDateTime", "", sbInstallDateTime, sbInstallDateTime.Capacity, installFile)

              ' A missing key leaves the empty default, which fails to parse; the outer Catch then
              ' returns False without running dbwrite. DateDiff below gives install time minus
              ' file creation time in seconds, so a file created at 10:00:05 for an install at
              ' 10:00:00 gives -5 and counts as up to date.
              Dim installTime As Date = Date.Parse(sbInstallDateTime.ToString)

              'Determine if the write file is newer than the installation (seconds)
              If DateDiff("s", File.GetCreationTime(wrtFile), installTime) < 0 Then bUpToDate = True
            End If

            If bUpToDate Then
              'Up to date
            Else
              ' Clears attributes such as read-only so the Delete that follows can remove the
              ' file.
              File.SetAttributes(wrtFile, FileAttributes.Normal)
              File.Delete(wrtFile)
            End If

          End If
          ' Only an up-to-date file survives to here; otherwise it was deleted above and must be
          ' rebuilt.
          If File.Exists(wrtFile) Then Return True

          'Run DBWrite
          Dim dbWritePath As String = Strings.AutoJoin(Path.DirectorySeparatorChar, FileLocations.Path(FileLocationEnum.AppRoot), "dbwrite.exe")

          'Check PC is allowed to run dbwrite here
          If Files.CheckFileAccess(dbWritePath, System.Security.Permissions.FileIOPermissionAccess.Read) Then
            'Ensure the write directory exists
            If Not Directory.Exists(wrtLoc) Then
              Directory.CreateDirectory(wrtLoc)
            End If

            'Check we have our directory
            If Directory.Exists(wrtLoc) Then
              'dbwrite - write to default path and create
              dbWritePath = dbWritePath + " -c -y -q """ + cdbFile + """ """ + wrtFile + """"
              ' Shell is told not to wait, so it returns at once and the loop below polls for the
              ' output file instead.
              Shell(dbWritePath, AppWinStyle.Hide, False)

              'Wait
              Dim timeStart As Date = Now()
              Dim timeNow As Double = 0
              ' A timeout of zero or less never satisfies the exit test, so the loop runs until
              ' the file appears; with 10 it gives up once more than 10 seconds have passed.
              Do Until timeOut > 0 AndAlso timeNow > timeOut
                timeNow = (Now() - timeStart).TotalSeconds
                If File.Exists(wrtFile) Then
                  ' Stamping the creation time with now makes the next Update treat this file as
                  ' newer than the install date.
                  File.SetCreationTime(wrtFile, Now())        'Overrides the file creation date
                  Exit Do
                End If
              Loop
              ' A timeout reports False even though dbwrite may still finish writing the file
              ' later.
              If timeOut > 0 AndAlso timeNow > timeOut Then Return False

              Return True
            End If
          End If
        End If

      Catch ex As Exception
        '' Do nothing

      End Try

      ' Reached when the database file is missing, dbwrite.exe fails the access check, the write
      ' folder could not be made, or any exception was swallowed.
      Return False
    End Function

  End Class
End Namespace
