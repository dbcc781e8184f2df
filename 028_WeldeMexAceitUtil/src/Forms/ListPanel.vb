' Lays out a scrolling panel of fixed-height item controls stacked top to bottom with PanelGap
' pixels around them, and relays each item's selection changes through one panel event. New items
' go below the lowest visible item. Hiding and showing happen in two steps: Hide or Show records a
' pending visibility on the item, then Update walks the items in order, applies each pending
' change and shifts every later item up or down by the space freed or taken. The visibility values
' -1 and +1 double as the sign of that shift.
Option Compare Text

Namespace Forms
    Public Class PanelListBase
        Inherits Panel

        ''' <summary>
        ''' The gap in pixels between items and from the panel's left edge. Each item is inset by
        ''' this amount on both sides.
        ''' </summary>
        Public Shared ReadOnly PanelGap As Integer = 4

        Public Event SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)

        Public Sub New()
            MyBase.New()
            Me.BorderStyle = BorderStyle.Fixed3D
            Me.BackColor = SystemColors.ControlDark
            Me.AutoScroll = True
        End Sub

        Public ReadOnly Property ListItems() As PanelListItemBase()
            Get
                Return Util.Array.GetArray(Of PanelListItemBase)(Me.Controls)
            End Get
        End Property

        Public ReadOnly Property SelectedListItems() As PanelListItemBase()
            Get
                Dim selectedItems As List(Of PanelListItemBase) = New List(Of PanelListItemBase)
                For Each item As PanelListItemBase In Me.ListItems
                    ' Items that are selected but hidden are left out.
                    If item.Selected AndAlso item.CurrentVisibility = PanelListItemBase.VisibilityEnum.Show Then selectedItems.Add(item)
                Next
                Return selectedItems.ToArray
            End Get
        End Property

        Protected Shadows Sub Add(ByVal listItem As PanelListItemBase)
            ' A new item goes PanelGap below the lowest visible item, or PanelGap from the top
            ' when no item is visible.
            Me.Add(listItem, Me.GetBottom() + PanelListBase.PanelGap)
        End Sub

        Private Shadows Sub Add(ByVal listItem As PanelListItemBase, ByVal top As Integer)
            If listItem IsNot Nothing Then
                listItem.Location = New Point(PanelListBase.PanelGap, top)
                ' The width follows the panel's current client width, and the height comes from
                ' the item's overridable PanelHeight.
                listItem.Size = New Size(MyBase.ClientSize.Width - PanelGap * 2, listItem.PanelHeight)

                ' The panel listens to each item so it can re-raise SelectionChanged. Remove and
                ' Clear detach this handler.
                AddHandler listItem.SelectionChanged, AddressOf Me.OnSelectionChanged
                MyBase.Controls.Add(listItem)
            End If
        End Sub

        Protected Shadows Sub AddRange(ByVal ParamArray listItems() As PanelListItemBase)
            ' Each item is placed below the previous one's Bottom instead of searching again for
            ' the lowest visible item, so the batch is laid out in argument order.
            Dim top As Integer = Me.GetBottom()
            For Each item As PanelListItemBase In listItems
                Me.Add(item, top + PanelListBase.PanelGap)
                top = item.Bottom
            Next
        End Sub

        Public Shadows Sub Remove(ByVal listItem As PanelListItemBase)
            If MyBase.Controls.Contains(listItem) Then
                ' Hiding first, with an immediate Update, moves the items below up to close the
                ' gap before the control leaves the collection.
                Me.Hide(listItem, True)

                MyBase.Controls.Remove(listItem)
                RemoveHandler listItem.SelectionChanged, AddressOf Me.OnSelectionChanged
            End If
        End Sub

        Public Shadows Sub Clear()
            For Each item As PanelListItemBase In Me.ListItems
                MyBase.Controls.Remove(item)
                RemoveHandler item.SelectionChanged, AddressOf Me.OnSelectionChanged
            Next
        End Sub

        Public Sub Hide(ByVal listItem As PanelListItemBase, ByVal immediate As Boolean)
            If listItem IsNot Nothing Then listItem.PendingVisibility = PanelListItemBase.VisibilityEnum.Hide
            ' With immediate False the change stays pending until a later Update call, so several
            ' Hide and Show calls can share one relayout.
            If immediate Then Me.Update()
        End Sub

        Public Sub Show(ByVal listItem As PanelListItemBase, ByVal immediate As Boolean)
            If listItem IsNot Nothing Then listItem.PendingVisibility = PanelListItemBase.VisibilityEnum.Show
            If immediate Then Me.Update()
        End Sub

        Public Overloads Sub Update()
            MyBase.Update()
            Dim movement As Integer = 0

            ' The accumulated shift is applied before an item's own change is examined, so a
            ' changing item stays in place and only the items after it move. For example, with
            ' height 24, hiding the second of three items gives movement -28, and the third item
            ' moves up 28 pixels.
            For Each item As PanelListItemBase In Me.ListItems
                If movement <> 0 Then item.Top += movement
                If Util.Enum.IsDefined(item.PendingVisibility) AndAlso _
                   item.PendingVisibility <> item.CurrentVisibility Then
                    movement += item.PendingVisibility * (item.Height + PanelListBase.PanelGap)
                    item.CurrentVisibility = item.PendingVisibility
                    item.PendingVisibility = Nothing 'to avoid superfluously triggering the above condition again
                End If
                item.Update()
            Next
        End Sub

        Public Overridable Sub OnSelectionChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent SelectionChanged(sender, e)
        End Sub

        ''' <summary>
        ''' Hidden items are ignored, so an item added after hidden ones lands directly below the
        ''' last visible one. With no visible items the result is 0.
        ''' </summary>
        Private Shadows Function GetBottom() As Integer
            Dim bottom As Integer = 0
            For Each item As PanelListItemBase In Me.ListItems
                If item.CurrentVisibility <> PanelListItemBase.VisibilityEnum.Hide Then bottom = Math.Max(bottom, item.Bottom)
            Next
            Return bottom
        End Function
    End Class

    ''' <summary>
    ''' Base class for the rows of PanelListBase. It tracks selection with colour feedback, plus a
    ''' current and a pending visibility that the owning panel applies in its Update.
    ''' </summary>
    Public Class PanelListItemBase
        Inherits Control

        ''' <summary>
        ''' These colours are shared and writable, so a change affects every item that ApplyColor
        ''' paints afterwards.
        ''' </summary>
        Public Shared StandardBackColor As Color = SystemColors.Window
        Public Shared StandardTextColor As Color = SystemColors.WindowText

        Public Shared SelectedBackColor As Color = SystemColors.Highlight
        Public Shared SelectedTextColor As Color = SystemColors.HighlightText

        Protected Shared ReadOnly InnerPadding As Integer = 4

        Public Shared Sub ApplyColor(ByVal control As Control, ByVal selected As Boolean)
            If selected Then
                control.BackColor = PanelListItemBase.SelectedBackColor
                control.ForeColor = PanelListItemBase.SelectedTextColor
            Else
                control.BackColor = PanelListItemBase.StandardBackColor
                control.ForeColor = PanelListItemBase.StandardTextColor
            End If
        End Sub

        Public Event SelectionChanged(ByVal sender As Object, ByVal e As EventArgs)

        Private mPanelList As PanelListBase
        ''' <summary>
        ''' Starts at 0, which is neither Hide nor Show, so no change is pending.
        ''' </summary>
        Private mPendingVisibility As VisibilityEnum = Nothing
        Private mCurrentVisibility As VisibilityEnum = VisibilityEnum.Show
        Private mSelected As Boolean = False

        Public Sub New(ByVal panelList As PanelListBase)
            MyBase.New()
            mPanelList = panelList
            ' panelList must not be Nothing, because its client width sizes the item here.
            Me.Size = New Size(panelList.ClientSize.Width, Me.PanelHeight)
            Me.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Me.Selected = False 'To make sure the colors are in proper place
        End Sub

        Public ReadOnly Property PanelList() As PanelListBase
            Get
                Return mPanelList
            End Get
        End Property

        Public Overridable ReadOnly Property PanelHeight() As Integer
            Get
                Return 24
            End Get
        End Property

        Public Overridable Property Selected() As Boolean
            Get
                Return mSelected
            End Get
            Set(ByVal value As Boolean)
                ' Colours are applied on every assignment, but SelectionChanged is raised only
                ' when the value actually changes.
                PanelListItemBase.ApplyColor(Me, value)
                If mSelected <> value Then
                    mSelected = value
                    RaiseEvent SelectionChanged(Me, New EventArgs)
                End If
            End Set
        End Property

        Public Property PendingVisibility() As VisibilityEnum
            Get
                Return mPendingVisibility
            End Get
            Set(ByVal value As VisibilityEnum)
                mPendingVisibility = value
            End Set
        End Property

        Public Property CurrentVisibility() As VisibilityEnum
            Get
                Return mCurrentVisibility
            End Get
            Set(ByVal value As VisibilityEnum)
                mCurrentVisibility = value
                ' Only the two defined values change Visible. Any other value is stored and
                ' Visible is left as it was.
                If mCurrentVisibility = VisibilityEnum.Show Then
                    MyBase.Visible = True
                ElseIf mCurrentVisibility = VisibilityEnum.Hide Then
                    MyBase.Visible = False
                End If
            End Set
        End Property

        Public Overridable Shadows Sub Update()
            MyBase.Update()
        End Sub

        Protected Overridable Sub OnItemClick(ByVal sender As Object, ByVal e As EventArgs)
            Try
                ' Only clicks raised by the item itself toggle selection. A failure while toggling
                ' goes to the exception display helper instead of propagating.
                If sender Is Me Then
                    Selected = Not Selected
                End If
            Catch ex As Exception
                Exceptions.Exception.Display(ex)
            End Try
        End Sub

        Public Enum VisibilityEnum
            ''' <summary>
            ''' PanelListBase.Update uses these numeric values as the direction of the layout shift,
            ''' so they must stay -1 and +1.
            ''' </summary>
            Hide = -1
            Show = 1
        End Enum
    End Class
End Namespace
