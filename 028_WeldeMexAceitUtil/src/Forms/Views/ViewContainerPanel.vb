' Turns a Windows Forms Panel into a view container that can be nested under another container. An
' owner passed at construction becomes the target of Activate and lends its tooltip provider, and
' the Views collection is created bound to this panel. Interface members map onto the panel's own
' Controls, Anchor, Text, Enabled and Visible, while Text, Enabled and GetWorkingArea are
' overridable so subclasses such as the labeled panel can redirect them.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports WeldeMex.Aceit.Util.Events

Namespace Forms.Views

''' <summary>
''' Inherits Windows.Forms.Panel to implement IViewContainer.
''' </summary>
Public Class ViewContainerPanel
    Inherits Panel
    Implements IViewContainer

#Region "Private Member Variables"

    Private mToolTipProvider As ToolTip
    Private mOwner As IViewContainer
    ''' <summary>
    ''' Receives this panel at field initialization, which runs before either constructor body.
    ''' </summary>
    Private mViews As New ViewCollection(Me)
#End Region

#Region "Constructors"

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ByVal owner As IViewContainer)
        If Not owner Is Nothing Then
            Me.Owner = owner
            ' The owner's tooltip is taken once here; setting Owner later, or changing the owner's
            ' ToolTipProvider, does not update this panel's reference.
            Me.ToolTipProvider = owner.ToolTipProvider
        End If
    End Sub

#End Region

#Region "IViewContainer Public Instance Properties"

    Public Property Owner() As IViewContainer Implements IViewContainer.Owner
        Get
            Return mOwner
        End Get
        Set(ByVal Value As Global.WeldeMex.Aceit.Util.Forms.Views.IViewContainer)
            mOwner = Value
        End Set
    End Property

    Public ReadOnly Property Views() As ViewCollection Implements IViewContainer.Views
        Get
            Return mViews
        End Get
    End Property

    Public Property ToolTipProvider() As System.Windows.Forms.ToolTip Implements IViewContainer.ToolTipProvider
        Get
            Return mToolTipProvider
        End Get
        Set(ByVal Value As Global.System.Windows.Forms.ToolTip)
            mToolTipProvider = Value
        End Set
    End Property

#End Region

#Region " IViewContainer Public Instance Properties Implementations "

    Private ReadOnly Property IViewContainer_Controls() As System.Windows.Forms.Control.ControlCollection Implements IViewContainer.Controls
        Get
            Return Me.Controls
        End Get
    End Property

    Private Property IViewContainer_Anchor() As System.Windows.Forms.AnchorStyles Implements IViewContainer.Anchor
        Get
            Return MyBase.Anchor
        End Get
        Set(ByVal Value As System.Windows.Forms.AnchorStyles)
            MyBase.Anchor = Value
        End Set
    End Property

    ''' <summary>
    ''' Protected and overridable so a subclass can send Text somewhere other than the panel's own
    ''' caption.
    ''' </summary>
    Protected Overridable Property _Text() As System.String Implements IViewContainer.Text
        Get
            Return MyBase.Text
        End Get
        Set(ByVal Value As Global.System.String)
            MyBase.Text = Value
        End Set
    End Property

    Protected Overridable Property _Enabled() As System.Boolean Implements IViewContainer.Enabled
        Get
            Return Me.Enabled
        End Get
        Set(ByVal Value As Global.System.Boolean)
            Me.Enabled = Value
        End Set
    End Property

    Private Overloads Property IViewContainer_Visible() As System.Boolean Implements IViewContainer.Visible
        Get
            Return Me.Visible
        End Get
        Set(ByVal Value As Global.System.Boolean)
            Me.Visible = Value
        End Set
    End Property

#End Region

#Region " IViewContainer Public Instance Methods "

    ''' <summary>
    ''' Returns the ClientRectangle of the Panel
    ''' </summary>
    Public Overridable Function GetWorkingArea() As Rectangle Implements IViewContainer.GetWorkingArea
        ' The whole client area; subclasses shrink it, and the labeled subclass calls this base
        ' version in its constructor to size its label.
        Return MyClass.ClientRectangle
    End Function

    Public Function Activate() As Boolean Implements IViewContainer.Activate
        If Not mOwner Is Nothing Then
            ' Activation is delegated up the owner chain; a panel without an owner falls through
            ' and returns False.
            Return mOwner.Activate()
        End If
    End Function

#End Region

End Class

End Namespace
