Imports System.Drawing
Imports System.Windows.Forms
Namespace Forms

''' <summary>
''' A TogglePanelButton is just a label that indicates it is clickable to toggle stuff.
''' </summary>
''' <eremarks>Depending on its "Clicky" property, the button can merely show as an inert label.</eremarks>
Public Class TogglePanelButton
    Inherits Label

#Region "Enums"

    ''' <summary>
    ''' When to allow button clicks to cause the parent list item to be selected.
    ''' AUTO means if any delegates are defined allow the selected change; if not, leave the state alone.
    ''' </summary>
    Public Enum ActivationEnum
        ''' <summary>
        ''' Under Always, a button without a canDisable delegate never turns non-clicky when its
        ''' list item is deselected.
        ''' </summary>
        Always
        WhenSelected
        ''' <summary>
        ''' Under Auto, only a canShow delegate makes the button turn non-clicky on deselect; the
        ''' other delegates play no part in this.
        ''' </summary>
        Auto
    End Enum

    ''' <summary>
    ''' Flag states used by the Behavior property
    ''' </summary>
    <Flags()> Public Enum FlagsEnum
        ''' <summary>
        ''' Returns whether the button turns inactive when the parent list item is deselected.
        ''' </summary>
        InactiveDisables = 1
        ''' <summary>
        ''' Returns the CanShow state
        ''' </summary>
        CanShow = 2
        ''' <summary>
        ''' Returns the CanEnable state
        ''' </summary>
        CanEnable = 4
        ''' <summary>
        ''' Returns the ShouldEnable state
        ''' </summary>
        ShouldEnable = 8
    End Enum

#End Region

#Region " Delegates "

    Public Delegate Function ButtonFactoryDelegate() As TogglePanelButton()
    Public Delegate Function ButtonStateDelegate(ByVal button As TogglePanelButton) As Boolean

#End Region

#Region " Class Variables "

    ''' <summary>
    ''' Global variable to indicate when to activate buttons when the parent list item is selected.
    ''' This needs to be set to the desired state before creating any buttons.
    ''' </summary>
    Public Shared ActiveWhen As ActivationEnum = ActivationEnum.Always

#End Region

#Region " Instance Variables "

    Private mClicky As Boolean = True
    Private mChecked As Boolean = False
    ''' <summary> DYNAMIC delegate determines if button should be visible. </summary>
    Private mCanShow As ButtonStateDelegate
    ''' <summary> ACTIVE state of the button </summary>
    Private mCanDisable As ButtonStateDelegate
    ''' <summary> CHECKED state; only applies if the button is ACTIVE </summary>
    Private mShouldEnable As ButtonStateDelegate
    ''' <summary> Font last created by Update for this button </summary>
    Private mFont As Font

#End Region

#Region " Events "

    ''' <summary>
    ''' This event is raised when the Checked state is ABOUT TO change.
    ''' </summary>
    Public Event CheckedChanging(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
    ''' <summary>
    ''' This event is raised AFTER the Checked state changes.
    ''' </summary>
    Public Event CheckedChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region " New "

    ''' <param name="caption">The button caption.</param>
    ''' <param name="canShow">Delegate that determines if the button should be visible at any given time; return nothing to use default behavior.</param>
    ''' <param name="shouldEnable">Delegate that determines if the button is checked; return nothing if the button cannot be checked.</param>
    ''' <param name="canDisable">Delegate that determines if the button can be disabled; return nothing to use <see cref="ActiveWhen"/>.</param>
    Public Sub New(caption As String,
                   Optional ByVal canShow As ButtonStateDelegate = Nothing,
                   Optional ByVal shouldEnable As ButtonStateDelegate = Nothing,
                   Optional ByVal canDisable As ButtonStateDelegate = Nothing)

        mCanShow = canShow
        mShouldEnable = shouldEnable
        mCanDisable = canDisable

        ' Buttons stay anchored to the right edge, so they keep their place when the item is
        ' resized.
        Anchor = AnchorStyles.Right
        TextAlign = ContentAlignment.MiddleCenter
        AutoSize = False
        Text = caption
        ' mChecked already starts False, so this raises no event and skips Update, which reads
        ' Parent colours before the button has a parent.
        Checked = False
        AddHandler Click, AddressOf OnButtonClicked

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Sets or returns whether the button is in a CHECKED state or not.
    ''' CheckedChanged event will be raised is state changes.
    ''' </summary>
    Public Property Checked As Boolean
        Get
            Return mChecked
        End Get
        Set(value As Boolean)
            ' Only a real change raises CheckedChanged and calls Update; setting the same value
            ' does nothing.
            If (mChecked <> value) Then
                mChecked = value
                RaiseEvent CheckedChanged(Me, New EventArgs())
                Update()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets or returns whether the button can cause a select state change if clicked.
    ''' </summary>
    Public Property Clicky As Boolean
        Get
            Return mClicky
        End Get
        Set(value As Boolean)
            If (mClicky <> value) Then
                mClicky = value
                Update()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the computed value of the button state flags.
    ''' </summary>
    ''' <param name="flags">Desired state flag.</param>
    Default Public ReadOnly Property Behavior(ByVal flags As FlagsEnum) As Boolean
        Get
            ' Flags are tested in this order and only the first one set is answered, so a combined
            ' value gets the InactiveDisables answer, then CanShow, and so on.
            If ((flags And FlagsEnum.InactiveDisables) <> 0) Then
                If (mCanDisable IsNot Nothing) Then
                    Return mCanDisable(Me)
                ElseIf (ActiveWhen = ActivationEnum.Always) Then
                    Return False
                ElseIf (ActiveWhen = ActivationEnum.WhenSelected) Then
                    Return True
                ElseIf (ActiveWhen = ActivationEnum.Auto) Then
                    Return (mCanShow IsNot Nothing)
                End If
            ElseIf ((flags And FlagsEnum.CanShow) <> 0) Then
                If (mCanShow Is Nothing) Then
                    Return True
                Else
                    Return mCanShow(Me)
                End If
            ElseIf ((flags And FlagsEnum.CanEnable) <> 0) Then
                ' CanEnable reports only whether a shouldEnable delegate exists, not what it
                ' returns.
                Return (mShouldEnable IsNot Nothing)
            ElseIf ((flags And FlagsEnum.ShouldEnable) <> 0) Then
                If (mShouldEnable Is Nothing) Then
                    Return True
                Else
                    Return mShouldEnable(Me)
                End If
            End If
            ' Nothing converts to False for a Boolean, so a value with none of these flags yields
            ' False.
            Return Nothing
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns a reference to the parent list item hosting this button.
    ''' </summary>
    ''' <typeparam name="T">Type of content held in the panel list.</typeparam>
    Public Function GetListItem(Of T)() As TogglePanelListItem(Of T)
        ' Returns Nothing when there is no parent or the parent holds a different T.
        If TypeOf (Parent) Is TogglePanelListItem(Of T) Then
            Return DirectCast(Parent, TogglePanelListItem(Of T))
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Update the button condition.
    ''' </summary>
    Overloads Sub Update()
        MyBase.Update()

        ' This reads Parent colours, so it must run only once the button sits in a container.
        If (Clicky AndAlso Checked) Then
            ForeColor = Parent.BackColor
            BackColor = SystemColors.Highlight
        ElseIf (Clicky) Then
            ForeColor = Parent.ForeColor
            BackColor = SystemColors.ButtonFace
        Else
            ForeColor = SystemColors.GrayText
            BackColor = Parent.BackColor
        End If
        ' Checked buttons are drawn bold whether or not they are clicky.
        Dim oldFont As Font = mFont
        mFont = New Font(Font, Generics.IIf(Checked, FontStyle.Bold, FontStyle.Regular))
        Font = mFont
        ' Font keeps its current value when given an equal one, so the font left unused is freed.
        If (Font IsNot mFont) Then
            mFont.Dispose()
            mFont = oldFont
        ElseIf (oldFont IsNot Nothing) Then
            oldFont.Dispose()
        End If

        If (Behavior(FlagsEnum.CanEnable)) Then
            ' Setting Clicky calls Update again, and that second pass sets the same value, so the
            ' recursion stops there. Without a shouldEnable delegate, Clicky keeps whatever value
            ' was last set.
            Clicky = Behavior(FlagsEnum.ShouldEnable)
        End If

        ' The button is hidden when either the canShow delegate says no or the control is
        ' disabled.
        Visible = (Behavior(FlagsEnum.CanShow) AndAlso Enabled)

    End Sub

#End Region

#Region " Overrides "

    Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
        ' The clip area is filled with BackColor before the label paints its text, so the colour
        ' chosen in Update shows behind the caption.
        Using brush As New SolidBrush(BackColor)
            e.Graphics.FillRectangle(brush, e.ClipRectangle)
        End Using
        MyBase.OnPaint(e)
    End Sub

    Private Sub OnButtonClicked(sender As Object, e As EventArgs)
        Try
            ' Non-clicky buttons ignore clicks entirely. A CheckedChanging handler can stop the
            ' toggle by setting Cancel.
            If Clicky Then
                Dim tmp As New System.ComponentModel.CancelEventArgs()
                RaiseEvent CheckedChanging(Me, tmp)
                If (Not tmp.Cancel) Then
                    Checked = Not Checked
                End If
            End If
        Catch ex As Exception
            Exceptions.Exception.Display(ex)
        End Try
    End Sub

#End Region

End Class

End Namespace
