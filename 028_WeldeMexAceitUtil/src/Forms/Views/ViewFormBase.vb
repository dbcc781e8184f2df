' Provides a base dialog form that hosts view containers and drives them through the form's life.
' Subclasses call RegisterContainer before Load and may set ClientContainer. On load the form
' fixes its minimum size, centers itself, binds saved options under its id and activates every
' registered view. OK validates each view, then runs the overridable Validate and Commit, and only
' then returns DialogResult.OK. Cancel commits when CommitOnCancel is set and always returns
' Cancel, and closing deactivates every view.
Imports WeldeMex.Aceit.Util.Drawing
Imports WeldeMex.Aceit.Util.Exceptions
Imports WeldeMex.Aceit.Util.Settings

Namespace Forms.Views
Public Class ViewFormBase
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Key under which FormOptions binds this form's saved settings on load; the parameterless
    ''' constructor leaves it Nothing, which skips binding.
    ''' </summary>
    Private mId As String

#Region " Help Support "
    ''' <summary>
    ''' Created on the first HelpKeyword assignment; while it is Nothing, HelpKeyword reads as
    ''' Nothing.
    ''' </summary>
    Private mHelpProvider As System.Windows.Forms.HelpProvider
#End Region

    ''' <summary>
    ''' IViewContainer instances added by RegisterContainer; load, close and OK walk them in
    ''' registration order.
    ''' </summary>
    Private mViewContainers As New System.Collections.ArrayList
    Private mClientContainer As System.Windows.Forms.Control
    Private mClientAreaGap As System.Drawing.Size
    ''' <summary>
    ''' True by default, so Cancel commits changes unless this is turned off.
    ''' </summary>
    Private mCommitOnCancel As Boolean = True

#Region " Base Implementation "
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Public Sub New(ByVal id As String, ByVal helpKeyword As String)
        Me.New()

        mId = id

        ' A Nothing or empty keyword creates no help provider and leaves the help button as
        ' designed.
        If Not helpKeyword Is Nothing AndAlso helpKeyword.Length > 0 Then
            Me.HelpKeyword = helpKeyword
        End If
    End Sub

    Public Sub New(ByVal caption As String, ByVal id As String, ByVal helpKeyword As String, _
                    ByVal smallIcon As System.Drawing.Icon)
        Me.New(id, helpKeyword)
        Me.Text = caption
        If Not smallIcon Is Nothing Then
            Icon = smallIcon
        Else
            ' Without an icon the form falls back to the 16-pixel document icon.
            Icon = Icons.LoadIcon(16, IconEnum.Document)
        End If
    End Sub

    Public Property HelpKeyword() As String
        Get
            If Not mHelpProvider Is Nothing Then
                ' With no provider the getter ends without a Return and so yields Nothing.
                Return mHelpProvider.GetHelpKeyword(Me)
            End If
        End Get
        Set(ByVal Value As String)
            If mHelpProvider Is Nothing Then
                ' The first assignment creates the provider; later assignments only change its
                ' keyword. The help button is enabled only while a provider exists.
                mHelpProvider = Help.GetHelpProvider(Me, Value)
            Else
                mHelpProvider.SetHelpKeyword(Me, Value)
            End If
            ShowHelpButton.Enabled = Not mHelpProvider Is Nothing
        End Set
    End Property

    Public Property CommitOnCancel() As Boolean
        Get
            Return mCommitOnCancel
        End Get
        Set(ByVal Value As Boolean)
            mCommitOnCancel = Value
        End Set
    End Property
#End Region

#Region " Client Container "
    Protected Property ClientContainer() As System.Windows.Forms.Control
        Get
            Return mClientContainer
        End Get
        Set(ByVal Value As System.Windows.Forms.Control)
            ' The form keeps the gap it has now around the container as the container grows.
            mClientContainer = Value
            ' Value must not be Nothing, because its size is read here. Example: a 400x300 form
            ' with a 380x250 container gives a gap of 20x50.
            mClientAreaGap = New System.Drawing.Size(Width - Value.Width, Height - Value.Height)
            AddHandler Value.Resize, AddressOf OnClientContainerResize
        End Set
    End Property
#End Region

#Region " Form Event Handlers "
    Protected Overridable Sub OnFormLoad(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles MyBase.Load
        Try
            ' The size at load becomes the minimum, so the user can enlarge the form but cannot
            ' shrink it below that size.
            MinimumSize = Size
            CenterToScreen()

            ' Saved options are bound only when an id was given.
            If Not (mId Is Nothing) AndAlso mId.Length > 0 Then
                FormOptions.Bind(Me, mId)
            End If

            ' Only containers registered before Load have their views activated here.
            For Each viewContainer As IViewContainer In mViewContainers
                For Each view As View In viewContainer.Views
                    view.IsActive = True
                Next
            Next
        Catch exp As System.Exception
            Exception.Display(exp)
        End Try
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)
        Try
            Try
                ' Views are deactivated in the same container order used on load; any error is
                ' shown rather than rethrown.
                For Each viewContainer As IViewContainer In mViewContainers
                    For Each view As View In viewContainer.Views
                        view.IsActive = False
                    Next
                Next
            Finally
                ' The base call, which raises FormClosed, runs even if a view throws while
                ' deactivating.
                MyBase.OnFormClosed(e)
            End Try
        Catch exp As System.Exception
            Exception.Display(exp)
        End Try
    End Sub
#End Region

    Private Sub OnClientContainerResize(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The form only grows. With a 20x50 gap, a container growing to 500 high raises Height to
        ' 550, but a shrinking container leaves the form unchanged.
        If sender Is ClientContainer Then
            If Height < (ClientContainer.Height + mClientAreaGap.Height) Then
                Height = (ClientContainer.Height + mClientAreaGap.Height)
            End If
            If Width < (ClientContainer.Width + mClientAreaGap.Width) Then
                Width = (ClientContainer.Width + mClientAreaGap.Width)
            End If
        End If
    End Sub


#Region " Button Event Handlers "
    Private Sub OnOkay(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles OkayButton.Click
        Try
            For Each viewContainer As IViewContainer In mViewContainers
                For Each view As View In viewContainer.Views
                    Try
                        ' A failing view brings its container to the front, and the rethrow skips
                        ' Validate, Commit and the OK result, so the dialog stays open and shows
                        ' the error.
                        view.Validate()
                    Catch exp As System.Exception
                        viewContainer.Activate()
                        Throw exp
                    End Try
                Next
            Next

            ' Form-level checks run only after every view has passed; both methods are empty here
            ' for subclasses to fill.
            Validate()
            Commit()
            DialogResult = System.Windows.Forms.DialogResult.OK
        Catch exp As System.Exception
            Exception.Display(exp)
        End Try
    End Sub

    Private Sub OnCancel(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles CloseButton.Click
        Try
            If CommitOnCancel Then
                Commit()
            End If
        Catch exp As System.Exception
            ' ignore exceptions
        Finally
            ' Cancel is the result even when Commit throws.
            DialogResult = System.Windows.Forms.DialogResult.Cancel
        End Try
    End Sub

    Private Sub OnShowHelp(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles ShowHelpButton.Click
        Try
            If Not mHelpProvider Is Nothing Then
                Help.ShowHelp(Me, mHelpProvider)
            End If
        Catch exp As System.Exception
            Exception.Display(exp)
        End Try
    End Sub
#End Region

    Protected Sub RegisterContainer(ByVal container As IViewContainer)
        If container Is Nothing Then
            Throw New System.ArgumentNullException("container")
        End If

        mViewContainers.Add(container)

        ' Each registered container shares the form's ToolTip component.
        container.ToolTipProvider = ToolTip
    End Sub

    Protected Overridable Sub Commit()

    End Sub

    Protected Overridable Sub Validate()

    End Sub


End Class
End Namespace
