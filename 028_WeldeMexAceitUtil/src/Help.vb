Option Compare Text

Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection
Imports System.Security
Imports System.Windows.Forms
Imports System.Windows.Forms.Design
Imports Aceit = WeldeMex.Aceit

''' <summary>
''' Shared helpers for opening compiled help and demo files. Names are resolved through the Help
''' file location, so callers may pass bare file names.
''' </summary>
Public Class Help

#Region "HTML Help API"

    Private Declare Function HtmlHelp Lib "hhctrl.ocx" Alias "HtmlHelpA" _
     (ByVal hWndCaller As IntPtr, ByVal pszFile As String, ByVal uCommand As Integer, _
      ByVal dwData As Integer) As Integer

    Private Declare Function GetDesktopWindow Lib "user32" () As IntPtr

    ''' <summary>
    ''' Maps each Form to the HelpInformation that wires its help button. An entry lives until the
    ''' form closes, when OnFormClose detaches the handler and removes it.
    ''' </summary>
    Private Shared sHelpInformationMap As Hashtable = New Hashtable

    ''' <summary>
    ''' Ties a form's help button to its HelpProvider. Disposing detaches the click handler, so the
    ''' button no longer calls into this class.
    ''' </summary>
    Private Class HelpInformation
        Implements IDisposable

        Public Parent As Control
        Public Button As Button
        Public Provider As HelpProvider

        Public Sub New(ByVal parent As Control, ByVal button As Button, ByVal provider As HelpProvider)
            Me.Parent = parent
            Me.Button = button
            Me.Provider = provider

            AddHandler Me.Button.Click, AddressOf OnShowHelp

        End Sub

        ''' <summary>
        ''' A failing help request is shown to the user here instead of propagating out of the click
        ''' event.
        ''' </summary>
        Private Sub OnShowHelp(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Help.ShowHelp(Me.Parent, Me.Provider)
            Catch ex As Exception
                Aceit.Util.Exceptions.Exception.Display(ex)
            End Try
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler Button.Click, AddressOf OnShowHelp
        End Sub
    End Class

#End Region

#Region " Public properties "

    ''' <summary>
    ''' Gets or sets the full path of the help file.
    ''' </summary>
    Public Shared Property HelpFile() As String
        Get
            ' The value is stored under the name of this accessor. String.Empty is the default, so
            ' callers test for an empty string rather than Nothing.
            Return Environment.Application.GetProperty(MethodBase.GetCurrentMethod(), [String].Empty, Nothing)
        End Get
        Set(ByVal Value As String)
            Environment.Application.SetProperty(MethodBase.GetCurrentMethod(), Value, Nothing)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the full path of the demo file or exe.
    ''' </summary>
    Public Shared Property DemoFile() As String
        Get
            Return Environment.Application.GetProperty(MethodBase.GetCurrentMethod(), [String].Empty, Nothing)
        End Get
        Set(ByVal Value As String)
            Environment.Application.SetProperty(MethodBase.GetCurrentMethod(), Value, Nothing)
        End Set
    End Property

    Public Shared DemoExecutable As String

#End Region

#Region " Public methods "

    ''' <summary>
    ''' Displays the help file.
    ''' </summary>
    Public Shared Sub ShowHelp()
        ShowHelp(Help.HelpFile, 0, False)
    End Sub

    ''' <summary>
    ''' Displays the help file using a specific context Id.
    ''' </summary>
    ''' <param name="contextId">The context Id number of the help file using the Help Workshop utility.</param>
    Public Shared Sub ShowHelp(ByVal contextId As Integer)
        ShowHelp(Help.HelpFile, contextId, False)
    End Sub

    ''' <summary>
    ''' Displays the help file.
    ''' </summary>
    ''' <param name="helpFile">The name of the help file.</param>
    Public Shared Sub ShowHelp(ByVal helpFile As String)
        ShowHelp(helpFile, 0, False)
    End Sub

    ''' <summary>
    ''' Displays the help file using a specifc context Id.
    ''' </summary>
    ''' <param name="helpFile">The name of the help file.</param>
    ''' <param name="contextId">The context Id number of the help file using the Help Workshop utility.</param>
    Public Shared Sub ShowHelp(ByVal helpFile As String, ByVal contextId As Integer)
        ShowHelp(helpFile, contextId, False)
    End Sub

    ''' <summary>
    ''' Displays the help file using a specifc context Id.  Can also force the help file to remain on top.
    ''' </summary>
    ''' <param name="helpFile">The filename of the help file.</param>
    ''' <param name="contextId">The context Id number of the help file using the Help Workshop utility.</param>
    ''' <param name="forceTopmost">If True, this method will attempt to force the help file to remain on top.</param>
    Public Shared Sub ShowHelp(ByVal helpFile As String, ByVal contextId As Integer, ByVal forceTopmost As Boolean)
        Dim qualifiedFileName As String = Environment.FileLocations.GetQualifiedFileName(helpFile, Environment.FileLocationEnum.Help)

        ' Check for incorrect parameters, or complain.
        If helpFile = [String].Empty Then
            Throw New ArgumentNullException("helpFile")
        End If

        If Not File.Exists(qualifiedFileName) Then
            Throw New UserException("Help file '" & helpFile & "' not found")
        End If

        ' Try to display a specific context.
        Dim handle As Integer
        If contextId <> 0 Then
            handle = HtmlHelp(GetDesktopWindow(), qualifiedFileName, 15, contextId)
        End If

        ' If we couldn't display a specific context, just display the table of contents.
        If handle = 0 Then
            handle = HtmlHelp(GetDesktopWindow(), qualifiedFileName, 1, 0)
        End If

        ' Both calls returning 0 means no help window was opened.
        If handle = 0 Then
            Throw New UserException("Help file " & qualifiedFileName & " could not be displayed.")
        End If

        If forceTopmost Then
            ' The window handle returned by HtmlHelp is the one forced topmost.
            Dim manager As Forms.ZOrderManager = New Forms.ZOrderManager(handle)
            manager.ForceTopmostDirect()
        End If
    End Sub

    Public Shared Sub ShowHelp(ByVal parent As Control, ByVal helpProvider As HelpProvider)
        If parent Is Nothing Then
            Throw New ArgumentNullException("parent")
        End If
        If helpProvider Is Nothing Then
            Throw New ArgumentNullException("helpProvider")
        End If

        ' The navigator and keyword are the ones GetHelpProvider set for this control.
        Dim helpFile As String = helpProvider.HelpNamespace
        Dim navigator As HelpNavigator = helpProvider.GetHelpNavigator(parent)
        Dim helpKeyword As String = helpProvider.GetHelpKeyword(parent)
        System.Windows.Forms.Help.ShowHelp(parent, helpFile, navigator, helpKeyword)
    End Sub

    Public Shared Function GetHelpProvider(ByVal control As Control, ByVal helpKeyword As String) As HelpProvider
        Return GetHelpProvider(control, Help.HelpFile, helpKeyword)
    End Function

    Public Shared Function GetHelpProvider(ByVal control As Control, ByVal helpFile As String, ByVal helpKeyword As String) As HelpProvider
        ' Returns Nothing rather than throwing when no help file is configured or it does not
        ' exist, so callers must handle a missing provider.
        If helpFile = [String].Empty Then
            Return Nothing
        End If

        Dim qualifiedFileName As String = Environment.FileLocations.GetQualifiedFileName(helpFile, Environment.FileLocationEnum.Help)
        If Not File.Exists(qualifiedFileName) Then
            Return Nothing
        End If

        Dim helpProvider As HelpProvider = New HelpProvider()
        helpProvider.HelpNamespace = qualifiedFileName

        ' A numeric keyword such as "1042" is opened as a topic Id. Any other text is looked up in
        ' the keyword index.
        If IsNumeric(helpKeyword) Then
            helpProvider.SetHelpNavigator(control, HelpNavigator.TopicId)
        Else
            helpProvider.SetHelpNavigator(control, HelpNavigator.KeywordIndex)
        End If
        helpProvider.SetHelpKeyword(control, helpKeyword)

        Return helpProvider
    End Function

    Public Shared Function GetHelpProvider(ByVal consumer As IHelpConsumer) As HelpProvider
        Return GetHelpProvider(consumer, Help.HelpFile)
    End Function

    Public Shared Function GetHelpProvider(ByVal consumer As IHelpConsumer, ByVal helpFile As String) As HelpProvider
        ' A consumer that is not a Control yields Nothing.
        If TypeOf consumer Is Control Then
            Dim control As Control = DirectCast(consumer, Control)

            Dim provider As HelpProvider = GetHelpProvider(control, helpFile, consumer.HelpKeyword)

            ' Only forms with a help button are tracked. Call this at most once per open form,
            ' because Hashtable.Add throws ArgumentException on a repeated key.
            If TypeOf control Is Form AndAlso consumer.GetHelpButton IsNot Nothing AndAlso provider IsNot Nothing Then
                sHelpInformationMap.Add(control, New HelpInformation(control, consumer.GetHelpButton, provider))

                AddHandler CType(control, Form).Closed, AddressOf OnFormClose
            End If

            Return provider
        End If
    End Function

    Private Shared Sub OnFormClose(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim form As Form = sender

        ' Detach first, so the shared class keeps no reference to the closed form.
        RemoveHandler form.Closed, AddressOf OnFormClose

        ' The Hashtable indexer returns Nothing for an unknown key, hence the check.
        Dim info As HelpInformation = sHelpInformationMap(form)
        If info IsNot Nothing Then
            info.Dispose()
            sHelpInformationMap.Remove(form)
        End If
    End Sub

    ''' <summary>
    ''' Starts from the parent, so a Form passed in is not returned itself. Returns Nothing when no
    ''' ancestor is a Form.
    ''' </summary>
    Private Shared Function GetParentForm(ByVal control As Control) As Form
        While control IsNot Nothing
            control = control.Parent
            If TypeOf control Is Form Then
                Return DirectCast(control, Form)
            End If
        End While
    End Function

    ''' <summary>
    ''' Runs the help file in... demo mode.
    ''' </summary>
    Public Shared Sub ShowDemo()
        ShowDemo(Help.DemoFile)
    End Sub

    ''' <summary>
    ''' Runs the help file in... demo mode.
    ''' </summary>
    Public Shared Sub ShowDemo(ByVal demoFile As String)
        ' A missing demo file is ignored silently, unlike ShowHelp, which throws.
        Dim demoQualifiedName As String = Environment.FileLocations.GetQualifiedFileName(demoFile, Environment.FileLocationEnum.Help)

        If Not File.Exists(demoQualifiedName) Then
            Exit Sub
        End If

        ' Option Compare Text makes this test case-insensitive. Other files are run through
        ' DemoExecutable, and nothing happens if that file does not exist.
        If Files.GetExtension(demoQualifiedName) = "exe" Then
            Shell(demoQualifiedName, AppWinStyle.MinimizedFocus)
        ElseIf File.Exists(Help.DemoExecutable) Then
            Shell(String.Format("""{0}"" ""{1}""", Help.DemoExecutable, demoQualifiedName), AppWinStyle.MinimizedFocus)
        End If
    End Sub

    ''' <summary>
    ''' Determines whether or not a help file location has been specified.
    ''' </summary>
    Public Shared ReadOnly Property HasHelp() As Boolean
        Get
            ' True only when a name is set and the resolved file exists, which are the same checks
            ' ShowHelp makes before opening.
            If Help.HelpFile = [String].Empty OrElse _
                Not File.Exists(Environment.FileLocations.GetQualifiedFileName(Help.HelpFile, Environment.FileLocationEnum.Help)) _
            Then
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Determines whether or not a demo file location has been specified.
    ''' </summary>
    Public Shared ReadOnly Property HasDemo() As Boolean
        Get
            If Help.DemoFile = [String].Empty OrElse _
                Not File.Exists(Environment.FileLocations.GetQualifiedFileName(Help.DemoFile, Environment.FileLocationEnum.Help)) _
            Then
                Return False
            End If

            Return True
        End Get
    End Property

#End Region

End Class
