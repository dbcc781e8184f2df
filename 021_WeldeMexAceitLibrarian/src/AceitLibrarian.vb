' Builds the set of libraries an application sees by opening a system path, a user package and an
' optional shared package through a Packager, and loads one signature verification key for all
' instances from a resource embedded in the assembly. The library paths are fixed first, by a
' constructor or the path properties, and then read once by Initialize. Nothing is opened until
' Initialize has been given a Packager. A separate progress class shows a dialog during a database
' conversion and turns the converter's master, outer and inner progress events into updates on
' that dialog.
Option Compare Text
Option Explicit On
Option Strict On
Option Infer Off

Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.DateTimes
Imports WeldeMex.Aceit.Util.Environment
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Files
Imports WeldeMex.Aceit.Util.Progress
Imports WeldeMex.Aceit.Util.Strings
Imports WeldeMex.Aceit.Workspace
Imports WeldeMex.Aceit.Util.Runtime

Imports System
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

<Guid("D55A93C5-9CE4-4CA5-9884-C662E3A0EA1D")> _
<ComVisible(True)> _
Public Class AceitLibrarian
    Implements IAceitLibrarian
    Implements ILibrariesProvider

    ''' <summary>
    ''' Shared by every instance and set only by the shared constructor; it stays Nothing when the
    ''' resource is missing or empty, or holds a key that is not a signing key.
    ''' </summary>
    Private Shared sSignatureVerificationKey As ISigningKey

    Shared Sub New()
        ' Runs once per AppDomain, before the type is first used, so a failing read or key parse
        ' surfaces as a TypeInitializationException.
        Dim manifestFileText As String = ReadManifestFile("verification.key")

        If Not String.IsNullOrEmpty(manifestFileText) Then
            Dim key As KeyBase = KeyBase.KeyFactory(manifestFileText)

            ' KeyFactory can produce other kinds of key, and only a signing key is kept.
            If TypeOf key Is ISigningKey Then
                sSignatureVerificationKey = CType(key, ISigningKey)
            End If
        End If
    End Sub

    Public Shared ReadOnly Property SignatureVerificationKey() As ISigningKey
        Get
            Return sSignatureVerificationKey
        End Get
    End Property

    ''' <summary>
    ''' Builds the resource name from the declaring type's namespace plus the file name, e.g.
    ''' "WeldeMex.Aceit.Librarian.verification.key". Returns Nothing when there is no declaring
    ''' type or no such resource.
    ''' </summary>
    Private Shared Function ReadManifestFile(ByVal fileName As String) As String
        Dim method As MethodBase = GetExecutingMethod()

        ' With no declaring type or no resource stream, the function falls through and returns
        ' Nothing, which is the Visual Basic default for a String result.
        If method.DeclaringType IsNot Nothing Then
            Dim assembly As Assembly = method.DeclaringType.Assembly
            Dim name As String = method.DeclaringType.Namespace
            ' GetManifestResourceStream matches resource names case-sensitively, even though this
            ' file sets Option Compare Text.
            Dim stream As Stream = assembly.GetManifestResourceStream(String.Format("{0}.{1}", name, fileName))

            If stream IsNot Nothing Then
                ' The outer Finally still closes the stream if the StreamReader constructor or
                ' ReadToEnd throws.
                Try
                    Dim reader As New StreamReader(stream)
                    Try
                        Return reader.ReadToEnd()
                    Finally
                        reader.Close()
                    End Try
                Finally
                    stream.Close()
                End Try
            End If
        End If
    End Function

    Public Sub New()
        ' The system and user paths are taken as returned, while the custom shared path is stored
        ' only when it is non-empty.
        Me.mSystemLibrariesPath = FileLocations.Path(FileLocationEnum.SystemLibrariesDirectory)
        Me.mUserLibrariesPath = FileLocations.Path(FileLocationEnum.UserLibrariesDirectory)
        Dim customSharedPath As String = FileLocations.Path(FileLocationEnum.CustomSharedLibraryDirectory)

        ' Under Visual Basic string comparison Nothing equals String.Empty, so a Nothing result
        ' also leaves mCustomSharedPath unset.
        If customSharedPath <> String.Empty Then
            Me.mCustomSharedPath = customSharedPath
        End If
    End Sub

    ''' <summary>
    ''' Paths not given here stay Nothing, and AddLibrary then skips them during Initialize.
    ''' </summary>
    Public Sub New(ByVal systemLibrariesPath As String)
        Me.mSystemLibrariesPath = systemLibrariesPath
    End Sub

    Public Sub New(ByVal systemLibrariesPath As String, ByVal userLibrariesPath As String)
        Me.mSystemLibrariesPath = systemLibrariesPath
        Me.mUserLibrariesPath = userLibrariesPath
    End Sub

    Public Sub New(ByVal packager As Packager)
        Me.New()
        ' The paths are set by the chained constructor before Initialize, because Initialize opens
        ' whatever the fields hold at that moment.
        Me.Initialize(packager)
    End Sub

    Public Sub New(ByVal packager As Packager, _
                   ByVal systemLibrariesPath As String)
        Me.New(systemLibrariesPath)
        Me.Initialize(packager)
    End Sub

    Public Sub New(ByVal packager As Packager, _
                   ByVal systemLibrariesPath As String, _
                   ByVal userLibrariesPath As String)
        Me.New(systemLibrariesPath, userLibrariesPath)
        Me.Initialize(packager)
    End Sub

    Public ReadOnly Property Packager() As Packager Implements IAceitLibrarian.Packager
        Get
            Return Me.mPackager
        End Get
    End Property

    Public ReadOnly Property Libraries() As LibraryCollection _
                                          Implements IAceitLibrarian.Libraries, _
                                                     ILibrariesProvider.Libraries
        Get
            Return Me.mLibraries
        End Get
    End Property

    Public Property SystemLibrariesPath() As String Implements IAceitLibrarian.SystemLibrariesPath
        Get
            Return Me.mSystemLibrariesPath
        End Get
        Set(ByVal value As String)
            Me.mSystemLibrariesPath = value
        End Set
    End Property

    Public Property UserLibrariesPath() As String Implements IAceitLibrarian.UserLibrariesPath
        Get
            Return Me.mUserLibrariesPath
        End Get
        Set(ByVal value As String)
            Me.mUserLibrariesPath = value
        End Set
    End Property

    Public Property CustomSharedPath() As String Implements IAceitLibrarian.CustomSharedPath
        Get
            Return Me.mCustomSharedPath
        End Get
        Set(ByVal value As String)
            Me.mCustomSharedPath = value
        End Set
    End Property

    Public Sub Initialize(ByVal packager As Packager) _
               Implements IAceitLibrarian.Initialize
        ' Initialize may succeed only once; setting a path property afterwards does not change
        ' Libraries.
        If Me.mPackager IsNot Nothing Then
            Throw New InvalidOperationException()
        End If

        If packager Is Nothing Then
            Throw New ArgumentNullException("packager")
        End If

        Me.mPackager = packager
        ' The system path is opened as a plain source, while the user and shared paths are opened
        ' as packages, each with a named entry inside.
        Me.AddLibrary(Me.mSystemLibrariesPath)
        Me.AddLibrary(Me.mUserLibrariesPath, "Custom.zip")
        Me.AddLibrary(Me.mCustomSharedPath, "Shared.zip")
    End Sub

    Public Function IsSystemSource(ByVal source As SourceBase) As Boolean _
                    Implements IAceitLibrarian.IsSystemSource
        ' Only a FileSource can count as a system source, and any other source returns the default
        ' False.
        If TypeOf source Is FileSource Then
            Dim sourceFile As FileSource = CType(source, FileSource)

            Select Case sourceFile.Type
                Case Else
                    Dim fileFullName As String = sourceFile.FullName
                    ' A file counts as a system source when its full name begins with the system
                    ' path, so "C:\Lib\Crv.lib" is one when the system path is "C:\Lib".
                    If StartsWith(fileFullName, Me.mSystemLibrariesPath) Then
                        Return True
                    End If
            End Select
        End If
    End Function

    Public Function GetDefinitions(ByVal librariesProvider As ILibrariesProvider, _
                                   ByVal toDepth As Integer, _
                                   ByVal searchAncestors As Boolean) As DefinitionCollection _
                    Implements IAceitLibrarian.GetDefinitions
        ' The result depends only on the arguments, not on this instance's paths or libraries.
        Return New DefinitionCollection(librariesProvider, toDepth, searchAncestors)
    End Function

    Private Sub AddLibraries(ByVal ParamArray paths() As String)
        ' Each path is added as a plain library, in argument order.
        For Each path As String In paths
            Me.AddLibrary(path)
        Next
    End Sub

    Private Sub AddLibrary(ByVal path As String)
        ' An empty or Nothing path is skipped, and a source the Packager cannot open is dropped
        ' without error.
        If path <> String.Empty Then
            Dim source As FileSource = Me.mPackager.Open(path)

            If source IsNot Nothing Then
                Me.mLibraries.Add(New Library(source, IsSystemSource(source), Me))
            End If
        End If
    End Sub

    Private Sub AddLibrary(ByVal path As String, _
                           ByVal name As String)
        If path <> String.Empty Then
            Dim zipFileSource As FileSource = Me.mPackager.Open(path, SourceTypeEnum.Package)

            If zipFileSource IsNot Nothing Then
                ' An outer library already found for this path is reused, so the inner entry is
                ' attached to it and no second outer entry is added.
                Dim library As Library = Me.mLibraries.Find(path)

                If library Is Nothing Then
                    library = New Library(zipFileSource.Name, _
                                          IsSystemSource(zipFileSource), _
                                          Me)
                    Me.mLibraries.Add(library)
                End If

                ' The named entry, for example "Custom.zip" under the user path, is opened as a
                ' child source and becomes a nested library of the package.
                Dim innerFileSource As FileSource = Me.mPackager.Open(JoinNameAndPath(path, name))

                If innerFileSource IsNot Nothing Then
                    library.Libraries.Add(New Library(innerFileSource, _
                                                      IsSystemSource(innerFileSource), _
                                                      Me))
                End If
            End If
        End If
    End Sub

    Private mSystemLibrariesPath As String
    Private mUserLibrariesPath As String
    Private mCustomSharedPath As String
    ''' <summary>
    ''' Created with the instance, so Libraries is never Nothing, even before Initialize.
    ''' </summary>
    Private mLibraries As New LibraryCollection()
    ''' <summary>
    ''' Nothing until Initialize; both AddLibrary overloads dereference it, so they may run only
    ''' after it is set.
    ''' </summary>
    Private mPackager As Packager
End Class

''' <summary>
''' Migrating a library consists of two phases.  The outer phase includes converting
''' each definition file (ie. Crv.lib, Road.lib), while the inner phase converts
''' everything within each definition.
''' </summary>
Public Class DatabaseConversionProgress
    Implements IDisposable

    Public Sub New(ByVal converter As DatabaseConverter)
        ' The dialog is shown right away, before any conversion event arrives, with task 0 used
        ' for the outer phase.
        Me.mConversionProgressDialog = New ProgressForm(ProgressFeaturesFlags.StatusAndCancelBtn Or _
                                                        ProgressFeaturesFlags.ProgressBar, _
                                                        "Converting...")
        Me.mOuterProgressTask = Me.mConversionProgressDialog.Task(0)
        Me.mOuterProgressTask.Status = String.Format("Opening '{0}'", converter.Path)
        Me.mConversionProgressDialog.Show()
        ' The converter raises the events, and this object only handles them; the handlers are not
        ' removed in Dispose.
        AddHandler converter.MasterProgress, AddressOf OnMasterProgress
        AddHandler converter.OuterProgress, AddressOf OnOuterProgress
        AddHandler converter.InnerProgress, AddressOf OnInnerProgress
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub OnMasterProgress(ByVal sender As Object, _
                                 ByVal e As ProgressEventArgs)
        ' Master progress only retitles the dialog, and events in any state other than Status are
        ' ignored.
        If e.State = ProgressStateEnum.Status Then
            Me.mConversionProgressDialog.Text = e.Message
        End If
    End Sub

    Private Sub OnOuterProgress(ByVal sender As Object, _
                                ByVal e As ProgressEventArgs)
        Me.UpdateTask(Me.mConversionProgressDialog, Me.mOuterProgressTask, e)
    End Sub

    Private Sub OnInnerProgress(ByVal sender As Object, _
                                ByVal e As ProgressEventArgs)
        ' The inner task is created on the first Register event, and a repeated Register is
        ' ignored while a task exists.
        If e.State = ProgressStateEnum.Register AndAlso Me.mInnerProgressTask Is Nothing Then
            Me.mInnerProgressTask = Me.mConversionProgressDialog.AddTask(String.Empty, True)
        ElseIf e.State = ProgressStateEnum.Unregister AndAlso Me.mInnerProgressTask IsNot Nothing Then
            Me.mConversionProgressDialog.RemoveTask(Me.mInnerProgressTask)
            Me.mInnerProgressTask = Nothing
        ElseIf Me.mInnerProgressTask IsNot Nothing Then
            Me.UpdateTask(Me.mConversionProgressDialog, Me.mInnerProgressTask, e)
        End If
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Me.mConversionProgressDialog IsNot Nothing Then
            ' The field is not cleared, so a second Dispose calls Close on the same form again.
            Me.mConversionProgressDialog.Close()
        End If
    End Sub

    Private Sub UpdateTask(ByVal progressForm As ProgressForm, _
                           ByVal progressTask As ProgressTask, _
                           ByVal e As ProgressEventArgs)
        ' A cancelled dialog flags the event instead of updating the task, and the cast requires
        ' the event arguments to be a CancelEventArgs.
        If progressForm.DialogResult = Windows.Forms.DialogResult.Cancel Then
            CType(e, CancelEventArgs).Cancel = True
        ElseIf progressTask IsNot Nothing Then
            ' Total and Processed are converted to Int32 for the task's target and value.
            progressTask.Target = CType(e.Total, Int32)
            progressTask.Value = CType(e.Processed, Int32)

            ' An increment with Processed 3, Total 10 and Message "Road.lib" shows "3 of 10,
            ' 'Road.lib'", and an empty message shows "3 of 10".
            If e.State = ProgressStateEnum.Increment Then
                If e.Message IsNot Nothing AndAlso _
                   e.Message.Length > 0 Then
                    progressTask.Status = String.Format("{0} of {1}, '{2}'", _
                                                        e.Processed, e.Total, _
                                                        e.Message)
                Else
                    progressTask.Status = String.Format("{0} of {1}", _
                                                        e.Processed, e.Total)
                End If
            ElseIf e.Message IsNot Nothing Then
                progressTask.Status = e.Message
            End If
        End If
    End Sub

    Private mConversionProgressDialog As ProgressForm
    ''' <summary>
    ''' Set once in the constructor from the dialog's first task and fed by OuterProgress events.
    ''' </summary>
    Private mOuterProgressTask As ProgressTask
    ''' <summary>
    ''' Exists only between inner Register and Unregister events, and is Nothing otherwise.
    ''' </summary>
    Private mInnerProgressTask As ProgressTask
End Class
