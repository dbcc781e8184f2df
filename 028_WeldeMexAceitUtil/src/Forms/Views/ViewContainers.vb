Namespace Forms.Views

    ''' <summary>The tab control of MultiPageViewForm, whose pages are ViewContainerPages.</summary>
    Public Class TabControlEx
        Inherits TabControl
    End Class

    ''' <summary>
    ''' A tab page holding views (see MultiPageViewForm.AddPage). Activating it selects the page.
    ''' </summary>
    Public Class ViewContainerPage
        Inherits TabPage
        Implements IViewContainer

        ''' <summary>
        ''' The container above this page. A page only stores it: Activate goes through the parent
        ''' tab control and never consults Owner.
        ''' </summary>
        Private mOwner As IViewContainer
        Private mToolTipProvider As ToolTip
        ''' <summary>
        ''' Built with this page passed in. Because the field is ReadOnly, Views hands out this same
        ''' collection for the whole life of the page.
        ''' </summary>
        Private ReadOnly mViews As New ViewCollection(Me)

        ''' <summary>
        ''' TabPage uses the text as the tab's caption. Owner and ToolTipProvider stay Nothing until
        ''' a caller sets them.
        ''' </summary>
        Public Sub New(ByVal text As String)
            MyBase.New(text)
        End Sub

        Public Property Owner() As IViewContainer Implements IViewContainer.Owner
            Get
                Return mOwner
            End Get
            Set(ByVal value As IViewContainer)
                mOwner = value
            End Set
        End Property

        Public ReadOnly Property Views() As ViewCollection Implements IViewContainer.Views
            Get
                Return mViews
            End Get
        End Property

        ''' <summary>
        ''' Only stored here. Unlike ViewContainerGroup, a page does not take this from an owner, so
        ''' whoever creates the page has to set it.
        ''' </summary>
        Public Property ToolTipProvider() As ToolTip Implements IViewContainer.ToolTipProvider
            Get
                Return mToolTipProvider
            End Get
            Set(ByVal value As ToolTip)
                mToolTipProvider = value
            End Set
        End Property

        ''' <summary>
        ''' Private members that implement the interface map it onto the control's own Controls,
        ''' Anchor, Text, Enabled and Visible. Callers holding only an IViewContainer reach the
        ''' control without the class exposing duplicates. A write through the interface is the same
        ''' as a write to the control.
        ''' </summary>
        Private ReadOnly Property IViewContainer_Controls() As Control.ControlCollection Implements IViewContainer.Controls
            Get
                Return Me.Controls
            End Get
        End Property

        Private Property IViewContainer_Anchor() As AnchorStyles Implements IViewContainer.Anchor
            Get
                Return Me.Anchor
            End Get
            Set(ByVal value As AnchorStyles)
                Me.Anchor = value
            End Set
        End Property

        Private Property IViewContainer_Text() As String Implements IViewContainer.Text
            Get
                Return Me.Text
            End Get
            Set(ByVal value As String)
                Me.Text = value
            End Set
        End Property

        Private Property IViewContainer_Enabled() As Boolean Implements IViewContainer.Enabled
            Get
                Return Me.Enabled
            End Get
            Set(ByVal value As Boolean)
                Me.Enabled = value
            End Set
        End Property

        Private Property IViewContainer_Visible() As Boolean Implements IViewContainer.Visible
            Get
                Return Me.Visible
            End Get
            Set(ByVal value As Boolean)
                Me.Visible = value
            End Set
        End Property

        ''' <summary>
        ''' A tab page draws no caption inside itself, so its whole client area, starting at 0,0, is
        ''' free for views.
        ''' </summary>
        Public Function GetWorkingArea() As Rectangle Implements IViewContainer.GetWorkingArea
            Return Me.ClientRectangle
        End Function

        ''' <summary>
        ''' Returns False when the page sits on no TabControl, for example before it is added or
        ''' after it is removed. Otherwise it selects the page and returns True, also when the page
        ''' was already selected.
        ''' </summary>
        Public Function Activate() As Boolean Implements IViewContainer.Activate
            ' TryCast gives Nothing instead of throwing when there is no parent or the parent is
            ' another kind of control.
            Dim tabs As TabControl = TryCast(Me.Parent, TabControl)
            If tabs Is Nothing Then Return False
            tabs.SelectedTab = Me
            Return True
        End Function
    End Class

    ''' <summary>
    ''' A group box around one top-level view and the views it holds (see ViewCollection); its
    ''' caption is the container's Text. Activation passes to the owner.
    ''' </summary>
    Public Class ViewContainerGroup
        Inherits GroupBox
        Implements IViewContainer

        ''' <summary>
        ''' Set by the constructor or by Owner. Activate hands its work to this field, so a group
        ''' with no owner cannot activate.
        ''' </summary>
        Private mOwner As IViewContainer
        Private mToolTipProvider As ToolTip
        Private ReadOnly mViews As New ViewCollection(Me)

        ''' <summary>
        ''' The owner is optional. With Nothing, the group has no owner and no tooltip provider, and
        ''' Activate returns False until Owner is assigned.
        ''' </summary>
        Public Sub New(ByVal owner As IViewContainer)
            If owner IsNot Nothing Then
                mOwner = owner
                ' The provider is copied once, here. Later changes to the owner's ToolTipProvider
                ' do not reach this group, and assigning Owner later copies nothing.
                mToolTipProvider = owner.ToolTipProvider
            End If
        End Sub

        Public Property Owner() As IViewContainer Implements IViewContainer.Owner
            Get
                Return mOwner
            End Get
            Set(ByVal value As IViewContainer)
                mOwner = value
            End Set
        End Property

        Public ReadOnly Property Views() As ViewCollection Implements IViewContainer.Views
            Get
                Return mViews
            End Get
        End Property

        Public Property ToolTipProvider() As ToolTip Implements IViewContainer.ToolTipProvider
            Get
                Return mToolTipProvider
            End Get
            Set(ByVal value As ToolTip)
                mToolTipProvider = value
            End Set
        End Property

        Private ReadOnly Property IViewContainer_Controls() As Control.ControlCollection Implements IViewContainer.Controls
            Get
                Return Me.Controls
            End Get
        End Property

        Private Property IViewContainer_Anchor() As AnchorStyles Implements IViewContainer.Anchor
            Get
                Return Me.Anchor
            End Get
            Set(ByVal value As AnchorStyles)
                Me.Anchor = value
            End Set
        End Property

        Private Property IViewContainer_Text() As String Implements IViewContainer.Text
            Get
                Return Me.Text
            End Get
            Set(ByVal value As String)
                Me.Text = value
            End Set
        End Property

        Private Property IViewContainer_Enabled() As Boolean Implements IViewContainer.Enabled
            Get
                Return Me.Enabled
            End Get
            Set(ByVal value As Boolean)
                Me.Enabled = value
            End Set
        End Property

        Private Property IViewContainer_Visible() As Boolean Implements IViewContainer.Visible
            Get
                Return Me.Visible
            End Get
            Set(ByVal value As Boolean)
                Me.Visible = value
            End Set
        End Property

        ''' <summary>The inside of the box, below its caption.</summary>
        Public Function GetWorkingArea() As Rectangle Implements IViewContainer.GetWorkingArea
            ' Unlike a page's ClientRectangle, this rectangle leaves out the border and caption,
            ' so it does not start at 0,0. Views placed in it must use its Location as well as its
            ' Size.
            Return Me.DisplayRectangle
        End Function

        Public Function Activate() As Boolean Implements IViewContainer.Activate
            ' Activation climbs the chain of owners. For a group inside a group inside a page, the
            ' call ends at the page's Activate, which selects its tab, and that page's result
            ' comes back down. A chain that never reaches a page gives False.
            If mOwner IsNot Nothing Then Return mOwner.Activate()
            Return False
        End Function
    End Class

End Namespace
