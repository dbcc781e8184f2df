Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms


Namespace Forms.Views

''' <summary>
''' Implements IViewContainer in a Windows.Forms.Panel.
''' To be used in Me.Views like a View.
''' Container adds an internal Label for a heading to the view.
''' </summary>
Public Class ViewContainerLabeledPanel
    Inherits ViewContainerPanel

#Region "Private Member Variables"

    Private mLabel As Label

#End Region

#Region "Constructors"

    ''' <summary>
    ''' A labelWidth of zero or less creates no label. The whole client area then stays the working
    ''' area.
    ''' </summary>
    Public Sub New(ByVal labelWidth As Integer)
        Me.New(Nothing, labelWidth)
    End Sub

    Public Sub New(ByVal owner As IViewContainer, ByVal labelWidth As Integer)
        MyBase.New(owner)

        If labelWidth > 0 Then 'draw the label
            ' MyBase is used so that the base client rectangle sets the label's position and
            ' height. The label gets the height the panel has at construction time.
            Dim outerRect As Rectangle = MyBase.GetWorkingArea
            mLabel = New Label
            mLabel.Location = New Point(outerRect.Left, outerRect.Top)
            mLabel.Size = New Size(labelWidth, outerRect.Height)
            ' The label is anchored only Left and Top, so it keeps its constructed height when the
            ' panel is resized.
            mLabel.Anchor = (AnchorStyles.Left Or AnchorStyles.Top)
            Me.Controls.Add(mLabel)
        End If

    End Sub

#End Region

#Region "IViewHandler - Protected Properties - Proxy to Internal Label"

    ''' <summary>
    ''' IViewContainer.Text maps to the heading label. Without a label, setting is ignored and
    ''' getting returns Nothing.
    ''' </summary>
    Protected Overrides Property _Text() As String
        Get
            If Not mLabel Is Nothing Then
                Return mLabel.Text
            End If
        End Get
        Set(ByVal Value As String)
            If Not mLabel Is Nothing Then
                mLabel.Text = Value
            End If
        End Set
    End Property

    Protected Overrides Property _Enabled() As Boolean
        Get
            Return MyClass.Enabled
        End Get
        Set(ByVal Value As Boolean)
            ' The label is kept in step with the panel's Enabled state.
            MyClass.Enabled = Value
            If Not mLabel Is Nothing Then
                mLabel.Enabled = Value
            End If
        End Set
    End Property

#End Region

#Region "Public Instance Methods - IViewContainer"

    ''' <summary>
    ''' Returns the ClientRectangle of the Panel, less the Width + some padding of the internal Label.
    ''' </summary>
    Public Overrides Function GetWorkingArea() As Rectangle
        If Not mLabel Is Nothing Then
            ' For a label whose right edge is at 80, the padding is 84. That strip is taken from
            ' the left of the working area.
            Dim padding As Integer = mLabel.Right + 4
            Return Global.WeldeMex.Aceit.Util.Drawing.Rectangle.GetRelativeArea(MyBase.GetWorkingArea, padding, 0, -padding, 0)
        Else 'no label
            Return MyBase.GetWorkingArea
        End If
    End Function

#End Region

End Class

End Namespace
