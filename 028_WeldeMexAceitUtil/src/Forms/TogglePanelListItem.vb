Option Compare Text
Imports System.Drawing
Imports System.Windows.Forms
Namespace Forms

''' <summary>
''' Represents an individual list item.
''' </summary>
Public Class TogglePanelListItem(Of T)
    Inherits PanelListItemBase

#Region " Instance Variables "

    Private mItem As T
    Private mLabel As Label
    Private mClicky As Util.TriState = TriState.Default
    Private mHasButtons As Boolean = False

#End Region

#Region " New "

    ''' <summary>
    ''' Creates a new item for the panel list
    ''' </summary>
    ''' <param name="item">New item to add to the list.</param>
    ''' <param name="buttonFactory">Factory method(s) to create 0 or more buttons.</param>
    Public Sub New(ByVal panelList As TogglePanelList(Of T), item As T, ByVal buttonFactory As TogglePanelButton.ButtonFactoryDelegate)

        MyBase.New(panelList)

        mItem = item
        AddHandler Click, AddressOf Me.OnItemClick

        ' Process all buttons in order and add to list
        Dim newButtons As TogglePanelButton()
        ' Buttons are laid out from right to left. Example: Width 200, InnerPadding 4, PanelHeight
        ' 24 gives btnHeight 20, first button Left 176, second Left 152, and a label width of 144.
        Dim x As Integer = Me.ClientSize.Width - InnerPadding
        Dim btnHeight As Integer = Me.PanelHeight - InnerPadding
        If (buttonFactory IsNot Nothing) Then
            newButtons = buttonFactory.Invoke()
            If (newButtons IsNot Nothing) Then
                For Each newButton As TogglePanelButton In newButtons
                    newButton.Size = New Size(btnHeight, btnHeight)
                    ' Buttons are square, btnHeight on each side, and centred vertically.
                    newButton.Location = New Point(x - btnHeight, (Me.ClientSize.Height - btnHeight) \ 2)
                    Me.Controls.Add(newButton)
                    ' Button clicks also reach OnItemClick, which ignores them because the sender
                    ' is neither the item nor its label.
                    AddHandler newButton.Click, AddressOf Me.OnItemClick
                    AddHandler newButton.CheckedChanged, AddressOf Me.OnButtonChecked
                    x = newButton.Left - InnerPadding
                    ' This stays False when the factory returns Nothing or an empty array.
                    mHasButtons = True
                Next
            End If
        End If

        ' Add label to panel (always fills leftover space, width-wise)
        mLabel = New Label()
        mLabel.Size = New Size(x - InnerPadding, btnHeight)
        mLabel.Location = New Point(InnerPadding, (Me.ClientSize.Height - btnHeight) \ 2)
        mLabel.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        mLabel.TextAlign = ContentAlignment.MiddleLeft
        mLabel.AutoSize = False
        mLabel.AutoEllipsis = True
        ' item must not be Nothing here, since ToString is called on it.
        mLabel.Text = item.ToString()
        Me.Controls.Add(mLabel)
        AddHandler mLabel.Click, AddressOf Me.OnItemClick

        ' This runs the Selected setter after the buttons are added, so each button's Update finds
        ' its Parent, starts unchecked and has its deselect rules applied.
        Selected = False

    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Sets or returns whether the list item can cause its parent to be selected if clicked.
    ''' </summary>
    Public Property Clicky As Util.TriState
        Get
            Return mClicky
        End Get
        Set(value As Util.TriState)
            mClicky = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the item.
    ''' </summary>
    Public ReadOnly Property Item As T
        Get
            Return mItem
        End Get
    End Property

    ''' <summary>
    ''' Sets or returns the text of the list item. Same as label.text.
    ''' </summary>
    Public Overrides Property Text() As String
        Get
            If (mLabel IsNot Nothing) Then
                Return mLabel.Text
            ElseIf (mItem IsNot Nothing) Then
                Return mItem.ToString()
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            If (mLabel IsNot Nothing) Then
                mLabel.Text = value
            Else
                ' The text cannot be set until the constructor has created the label.
                Throw New InvalidOperationException()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets or returns whether this item is currently selected. A selected item has its text displayed in inverse colors.
    ''' </summary>
    Public Overrides Property Selected() As Boolean
        Get
            Return MyBase.Selected()
        End Get
        Set(value As Boolean)
            MyBase.Selected = value

            ' Hightlight text if selected (show background with FOREcolor)
            If (mLabel IsNot Nothing) Then
                ' This runs after the base setter, so the label takes the item's ForeColor as it
                ' stands after the change.
                mLabel.ForeColor = ForeColor
            End If

            ' If deselecting then reset child buttons and allow them to turn themselves off too
            For Each entry As TogglePanelButton In Buttons
                If (Not value) Then
                    ' Unchecking raises CheckedChanged, which updates the sibling buttons through
                    ' OnButtonChecked. Selecting never restores Clicky here; only a shouldEnable
                    ' delegate turns it back on in the button's Update.
                    entry.Checked = False
                    If (entry.Behavior(TogglePanelButton.FlagsEnum.InactiveDisables)) Then
                        entry.Clicky = False
                    End If
                End If
            Next

            ' Let children adjust to the state change
            For Each entry As TogglePanelButton In Buttons
                entry.Update()
            Next
        End Set
    End Property

    ''' <summary>
    ''' Lookup and return a button given its caption.
    ''' </summary>
    ''' <param name="caption">Button's caption.</param>
    Default Public ReadOnly Property Button(ByVal caption As String) As TogglePanelButton
        Get
            For Each EachButton As TogglePanelButton In Buttons
                ' Option Compare Text makes this match ignore case. When captions repeat, the
                ' first button wins.
                If (EachButton.Text = caption) Then
                    Return EachButton
                End If
            Next
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Return the array of buttons associated with this list item.
    ''' </summary>
    Public ReadOnly Property Buttons As TogglePanelButton()
        Get
            Return Array.GetArray(Of TogglePanelButton)(Me.Controls)
        End Get
    End Property

    ''' <summary>
    ''' Return true if the list item has at least one button.
    ''' </summary>
    Public ReadOnly Property HasButtons() As Boolean
        Get
            Return mHasButtons
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Adjust the visibility and size of the item.
    ''' </summary>
    Public Overrides Sub Update()
        MyBase.Update()

        For Each btn As TogglePanelButton In Buttons
            btn.Update()
        Next
    End Sub

#End Region

#Region " Event Handlers "

    Protected Overrides Sub OnItemClick(sender As Object, e As System.EventArgs)
        Try
            If (sender Is Me) OrElse (sender Is mLabel) Then
                ' Only clicks on the item or its label can toggle selection.
                If (Convert.ToBoolean(Me.Clicky, Not Me.HasButtons)) Then
                    Selected = Not Selected
                End If
            End If
        Catch ex As Exception
            Exceptions.Exception.Display(ex)
        End Try
    End Sub


    Public Sub OnButtonChecked(sender As Object, e As System.EventArgs)
        Try
            For Each btn As TogglePanelButton In Buttons
                ' Inform all our buttons
                If (btn IsNot sender) Then
                    btn.Update()
                End If
            Next
        Catch ex As Exception
            Exceptions.Exception.Display(ex)
        End Try
    End Sub

#End Region

End Class
End Namespace
