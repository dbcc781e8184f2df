' Shows a check box that either heads a group of sub-views, enabling and disabling them as it is
' ticked, or stands alone as a simple option. The constructors store the label, tool tip and
' requested mode, and hand the base view a caption derived from the label. Render creates the
' check box and sets the mode from where it is drawn, replacing the requested one. In container
' mode the group starts disabled, and OnToggled keeps its controls enabled only while the box is
' checked. State, State2 and ThreeState act on the box only after Render.
Option Compare Text

Imports System.Windows.Forms
Imports System.Drawing

Namespace Forms.Views

    Public Class ToggleView : Inherits View

#Region " Class Methods "

        ''' <summary>
        ''' Container mode yields padding as wide as the text plus OPTIONTEXT_PADDING, so the group
        ''' caption leaves room for the check box Render places over it. Composite yields an empty
        ''' caption, which sends Render to the standalone branch. Any other mode yields Nothing.
        ''' </summary>
        Private Shared Function GetCaption(ByVal text As String, ByVal mode As View.ModeEnum) As String
            If mode = View.ModeEnum.Container Then
                Return View.GetTextPadding(Nothing, View.GetTextWidth(Nothing, text, View.OPTIONTEXT_PADDING))
            ElseIf mode = View.ModeEnum.Composite Then
                Return String.Empty
            End If
            Return Nothing
        End Function

#End Region
#Region " Constructors "
        ''' <summary>
        ''' Generates a Toggle with no sub-views
        ''' </summary>
        Public Sub New(ByVal text As String)
            Me.New(text, View.ModeEnum.Container, CType(Nothing, String))
        End Sub

        Public Sub New(ByVal text As String, ByVal toolTip As String)
            Me.New(text, View.ModeEnum.Container, toolTip)
        End Sub

        Public Sub New(ByVal text As String, ByVal mode As View.ModeEnum)
            Me.New(text, mode, CType(Nothing, String))
        End Sub

        Public Sub New(ByVal text As String, ByVal mode As View.ModeEnum, ByVal toolTip As String)
            ' The base view receives only the derived caption, so the label is kept in mText for
            ' the check box.
            MyBase.New(ToggleView.GetCaption(text, mode))
            Me.mText = text
            Me.mMode = mode
            Me.mToolTip = toolTip
        End Sub


        ''' <summary>
        ''' Generates a Toggle with sub-views
        ''' </summary>
        Public Sub New(ByVal text As String, ByVal ParamArray views As View())
            Me.New(text, CType(Nothing, String), views)
        End Sub

        Public Sub New(ByVal text As String, ByVal toolTip As String, ByVal ParamArray views As View())
            ' Sub-view toggles always use the container caption, and mMode keeps its field default
            ' of Container.
            MyBase.New(ToggleView.GetCaption(text, View.ModeEnum.Container), views)
            Me.mText = text
            Me.mToolTip = toolTip
        End Sub


#End Region

#Region " Properties "

        ''' <summary>
        ''' Before Render creates the check box, reads give False and writes are ignored.
        ''' </summary>
        Public Property State() As Boolean
            Get
                If (Me.mToggleCheckBox IsNot Nothing) Then
                    Return Me.mToggleCheckBox.Checked
                End If
                Return False
            End Get
            Set(ByVal value As Boolean)
                If Me.mToggleCheckBox IsNot Nothing Then
                    Me.mToggleCheckBox.Checked = value
                End If
            End Set
        End Property
        Public Property State2() As TriState
            Get
                If Me.mToggleCheckBox IsNot Nothing Then
                    Select Case Me.mToggleCheckBox.CheckState
                        Case CheckState.Checked
                            Return TriState.True
                        Case CheckState.Unchecked
                            Return TriState.False
                        Case Else
                            Return TriState.Default
                    End Select
                End If
                ' With no check box yet, Nothing yields the TriState type's default value.
                Return Nothing
            End Get
            Set(ByVal value As TriState)
                If Me.mToggleCheckBox IsNot Nothing Then
                    Select Case value
                        Case TriState.True
                            Me.mToggleCheckBox.CheckState = CheckState.Checked
                        Case TriState.False
                            Me.mToggleCheckBox.CheckState = CheckState.Unchecked
                        ' ThreeState is switched on so that clicking can also cycle back through
                        ' the indeterminate state.
                        Case Else
                            Me.mToggleCheckBox.ThreeState = True
                            Me.mToggleCheckBox.CheckState = CheckState.Indeterminate
                    End Select
                End If
            End Set
        End Property
        Public Property ThreeState() As Boolean
            Get
                If Me.mToggleCheckBox IsNot Nothing Then
                    Return Me.mToggleCheckBox.ThreeState
                End If
                ' Nothing converts to False for a Boolean.
                Return Nothing
            End Get
            Set(ByVal value As Boolean)
                If Me.mToggleCheckBox IsNot Nothing Then
                    Me.mToggleCheckBox.ThreeState = value
                End If
            End Set
        End Property

        Public ReadOnly Property Mode() As View.ModeEnum
            Get
                Return Me.mMode
            End Get
        End Property

        Public Overrides Property Enabled() As Boolean
            Get
                Return MyBase.Enabled
            End Get
            Set(ByVal value As Boolean)
                MyBase.Enabled = value
                Dim ctrl As System.Windows.Forms.Control
                If Me.Container IsNot Nothing Then
                    For Each ctrl In Me.Container.Controls
                        ' In container mode the check box itself is skipped, so it stays clickable
                        ' and can re-enable the group. In composite mode it is disabled along with
                        ' everything else.
                        If ctrl IsNot Me.mToggleCheckBox OrElse Me.mMode <> View.ModeEnum.Container Then
                            ctrl.Enabled = value
                        End If
                    Next
                End If
            End Set
        End Property

        Protected mToggleCheckBox As System.Windows.Forms.CheckBox

        Private mText As String
        Private mToolTip As String
        Private mMode As View.ModeEnum = View.ModeEnum.Container

#End Region

#Region " Public Interface "


        Public Overrides Function GetMinimumSize() As System.Drawing.Size
            ' The height fits one text-box row plus the default bottom padding.
            Return New System.Drawing.Size(Me.StandardWidth, View.TEXTBOX_HEIGHT + View.DefaultBottomPadding)
        End Function

        Public Overrides Sub Render(ByVal container As IViewContainer)
            MyBase.Render(container)
            ' Under VB string rules a Nothing caption equals String.Empty. A composite caption, or
            ' any container other than a group, therefore gets a standalone box.
            If Caption <> String.Empty AndAlso TypeOf container Is ViewContainerGroup Then
                ' The offsets line the checkbox up with the groupbox a little better.
                Me.mToggleCheckBox = Me.CreateCheckBox(Me.mText, -5, 6)
                Me.mMode = View.ModeEnum.Container

            Else
                Me.mToggleCheckBox = Me.CreateCheckBox(Me.mText)
                Me.mMode = View.ModeEnum.Composite
            End If
            ' The box is unchecked before the handler is attached, so this line never raises
            ' OnToggled.
            Me.mToggleCheckBox.Checked = False
            AddHandler Me.mToggleCheckBox.CheckedChanged, AddressOf Me.OnToggled
            ' A Nothing tool tip compares equal to String.Empty and is skipped.
            If Me.mToolTip <> String.Empty Then Me.SetToolTip(Me.mToggleCheckBox, Me.mToolTip)
            ' Because the box starts unchecked, the group's other controls start disabled to match
            ' it.
            If Me.mMode = View.ModeEnum.Container Then Me.Enabled = False
        End Sub

#End Region

#Region " Event Handlers "

        ''' <summary>
        ''' In container mode the check state drives Enabled for the group. ViewChange runs in both
        ''' modes, and any exception is shown through Exceptions.Exception.Display instead of
        ''' escaping the event.
        ''' </summary>
        Private Sub OnToggled(ByVal sender As System.Object, ByVal e As System.EventArgs)
            Try
                If Me.mMode = View.ModeEnum.Container Then
                    Me.Enabled = Me.mToggleCheckBox.Checked
                End If
                MyBase.ViewChange()
            Catch ex As System.Exception
                Exceptions.Exception.Display(ex)
            End Try
        End Sub

#End Region

    End Class

End Namespace
