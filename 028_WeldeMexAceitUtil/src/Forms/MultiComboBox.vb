' Extends the associative combo box into an owner-drawn list whose entries can carry check boxes,
' with a shared Select All entry and one Blanks entry standing for empty strings. When the
' drop-down list asks for its colours, the control catches that list's window handle and hands it
' to a NativeWindow helper. While check boxes are on, the helper intercepts left clicks and the
' space key and reports them through OnCheckedChanged. Checked objects are kept in a separate
' list. OnDrawItem paints each box from that list and draws a count summary in the closed box.
Option Compare Text

Namespace Forms
    Public Class MultiComboBox
        Inherits AssociativeComboBox

        Private Const WM_CTLCOLORLISTBOX As Integer = &H134
        Private Const WM_LBUTTONDOWN As Integer = &H201
        Private Const WM_KEYDOWN As Integer = &H100
        Private Const WM_COMMAND As Integer = &H111
        ''' <summary>
        ''' Reflected notifications arrive with this bit added to the original message number, and
        ''' WndProc strips it.
        ''' </summary>
        Private Const OCM_MASK As Integer = &H2000
        Private Const OCM_COMMAND As Integer = OCM_MASK + WM_COMMAND
        Private Const VK_SPACE As Integer = &H20
        Private Const CB_SHOWDROPDOWN As Integer = &H14F

        Private Const CBN_CLOSEUP As Integer = 8
        Private Const CBN_SELENDOK As Integer = 9

        ''' <summary>
        ''' Holds the objects currently checked. The Select All entry is never stored here; its
        ''' state is derived from the count.
        ''' </summary>
        Private mCheckedItems As New List(Of Object)
        Private mHelperWindow As HelperWindow

        Public Shared ReadOnly SelectAllItem As New SpecialItem(SpecialItem.TypeEnum.SelectAll)
        Public Shared ReadOnly BlanksItem As New SpecialItem(SpecialItem.TypeEnum.Blanks)

        Public Sub New()
            Me.New(False)
        End Sub

        Public Sub New(ByVal checkBoxes As Boolean)
            MyBase.New()

            mHelperWindow = New HelperWindow(Me, AddressOf Me.OnCheckedChanged)
            MyBase.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
            ' The flag is set on the helper directly, so no Refill runs here as it would through
            ' the CheckBoxes property.
            mHelperWindow.CheckBoxes = checkBoxes
        End Sub

        Public Sub New(ByVal textDelegate As Util.Strings.StringConversionDelegate, ByVal checkBoxes As Boolean)
            MyBase.New(textDelegate)

            mHelperWindow = New HelperWindow(Me, AddressOf Me.OnCheckedChanged)
            MyBase.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
            mHelperWindow.CheckBoxes = checkBoxes
        End Sub

        Public Shadows Property CheckBoxes() As Boolean
            Get
                Return mHelperWindow.CheckBoxes
            End Get
            Set(ByVal value As Boolean)
                ' Changing the mode refills the list so the Select All entry is added or dropped.
                If mHelperWindow.CheckBoxes <> value Then
                    mHelperWindow.CheckBoxes = value
                    Refill()
                End If
            End Set
        End Property

        Public ReadOnly Property CheckedItems() As List(Of Object)
            Get
                Return mCheckedItems
            End Get
        End Property

        Public Overrides Sub Refill(ByVal items As System.Collections.IEnumerable, ByVal restoreSelection As Boolean)
            Dim allItems As New List(Of Object)
            If Me.CheckBoxes Then allItems.Add(SelectAllItem)

            ' Empty strings collapse into one Blanks entry, and Nothing and any SpecialItem in the
            ' input are skipped, so refilling from the control's own items does not duplicate
            ' them. For example, Select All, A, an empty string, B and Blanks refill as Select
            ' All, A, Blanks, B.
            For Each item As Object In items
                If TypeOf item Is String Then
                    If CStr(item) <> String.Empty Then
                        allItems.Add(item)
                    ElseIf Not allItems.Contains(BlanksItem) Then
                        allItems.Add(BlanksItem)
                    End If
                ElseIf item IsNot Nothing AndAlso Not TypeOf item Is SpecialItem Then
                    allItems.Add(item)
                End If
            Next

            MyBase.Refill(allItems, restoreSelection)
        End Sub

        Private Function OnCheckedChanged(ByVal index As Integer, ByVal keyboard As Boolean) As Boolean
            ' Without check boxes, a click or the space key just selects the entry.
            If Not mHelperWindow.CheckBoxes Then
                Me.SelectedIndex = index
            ElseIf index >= 0 Then
                Dim item As Object = Me.Item(index)

                If item Is SelectAllItem Then
                    ' Select All works as a toggle: when every counted entry is checked it
                    ' unchecks all of them, otherwise it checks the rest without duplicating
                    ' entries already checked.
                    If mCheckedItems.Count = GetItemCount() Then
                        mCheckedItems.Clear()
                    Else
                        For Each check As Object In Me.GetItems
                            If check IsNot SelectAllItem AndAlso Not mCheckedItems.Contains(check) Then mCheckedItems.Add(check)
                        Next
                    End If
                ElseIf mCheckedItems.Contains(item) Then
                    mCheckedItems.Remove(item)
                Else
                    mCheckedItems.Add(item)
                End If
            End If

            ' The items are redrawn so the boxes and the summary show the new state. Returning
            ' True tells the helper to swallow the message.
            Me.RefreshItems()
            Me.Refresh()

            Return True
        End Function

        Protected Overrides Sub OnDrawItem(ByVal e As System.Windows.Forms.DrawItemEventArgs)
            ' The focused index is remembered because the space key carries no position, and the
            ' helper uses this index to toggle the right entry.
            If e.State And DrawItemState.Focus Then
                mHelperWindow.LastFocused = e.Index
            End If

            Using backBrush As New SolidBrush(e.BackColor)
                e.Graphics.FillRectangle(backBrush, e.Bounds)
            End Using
            Dim text As String = String.Empty
            Dim box As Rectangle = e.Bounds
            ' A negative index is the closed part of the box. In check-box mode it shows a summary
            ' instead of an entry.
            If e.Index >= 0 Then
                Dim item As Object = Me.Item(e.Index)
                text = Me.TextDelegate(item)
                Dim checked As Boolean = False
                If item Is SelectAllItem Then
                    ' Select All is drawn checked exactly when the number of checked objects
                    ' equals the counted entries.
                    checked = (mCheckedItems.Count = GetItemCount())
                Else
                    checked = mCheckedItems.Contains(item)
                End If
                If mHelperWindow.CheckBoxes Then
                    ' The glyph sits in the first 16 pixels, and the text is shifted right by the
                    ' same amount.
                    box = New Rectangle(e.Bounds.X + 16, e.Bounds.Y, e.Bounds.Width - 16, e.Bounds.Height)
                    Windows.Forms.CheckBoxRenderer.RenderMatchingApplicationState = True
                    Windows.Forms.CheckBoxRenderer.DrawCheckBox(e.Graphics, e.Bounds.Location, box, _
                                                                String.Empty, e.Font, False, _
                                                                Util.Generics.IIf(Of Windows.Forms.VisualStyles.CheckBoxState)( _
                                                                        checked, _
                                                                        Windows.Forms.VisualStyles.CheckBoxState.CheckedNormal, _
                                                                        Windows.Forms.VisualStyles.CheckBoxState.UncheckedNormal))
                End If
            ElseIf mHelperWindow.CheckBoxes Then
                ' For example, with A, B and Blanks listed, two checked gives 2 Values, all three
                ' gives All Values, and one shows that entry's own text.
                If mCheckedItems.Count = 0 Then
                    text = "Select Values"
                ElseIf mCheckedItems.Count = Me.GetItemCount Then
                    text = "All Values"
                ElseIf mCheckedItems.Count = 1 Then
                    text = Me.TextDelegate(mCheckedItems(0))
                Else
                    text = String.Format("{0} Values", mCheckedItems.Count)
                End If
            End If
            Using textBrush As New SolidBrush(Util.Generics.IIf(Of System.Drawing.Color)(MyBase.Enabled, e.ForeColor, System.Drawing.SystemColors.InactiveCaptionText))
                e.Graphics.DrawString(text, e.Font, textBrush, box.Location)
            End Using
        End Sub

        Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
            Dim msg As Integer = m.Msg

            'Deal with reflected messages
            If (m.Msg And OCM_MASK) = OCM_MASK Then
                msg = (m.Msg And Not OCM_MASK)
            End If

            'When the helper needs a handle, give it to her
            If msg = WM_CTLCOLORLISTBOX Then
                ' The list announces itself with WM_CTLCOLORLISTBOX, whose lParam is its handle.
                ' The helper attaches to it only the first time.
                If mHelperWindow.Handle = IntPtr.Zero Then
                    mHelperWindow.AssignHandle(m.LParam)
                End If
            ElseIf msg = WM_COMMAND Then
                ' The notification code is the high word of wParam.
                Dim notificationCode As Integer = Util.Convert.GetHiWord(m.WParam.ToInt32())

                If notificationCode = CBN_CLOSEUP Then
                    If Me.CheckBoxes Then
                        ' Clearing the selection after the list closes makes the closed box draw
                        ' the summary instead of the last highlighted entry.
                        Me.SelectedIndex = -1
                    End If
                End If
            End If

            MyBase.WndProc(m)
        End Sub

        ''' <summary>
        ''' Counts the entries that stand for real values: the total minus Nothing entries and
        ''' special items excluded from the count. For example, Select All, A, B and Blanks give 4 -
        ''' 1 = 3, because Blanks is counted.
        ''' </summary>
        Private Function GetItemCount() As Integer
            Dim count As Integer = MyBase.GetCount
            For Each item As SpecialItem In MyBase.GetItems(Of SpecialItem)()
                If item Is Nothing OrElse Not item.IncludeInCount Then count -= 1
            Next
            Return count
        End Function

        Public Class SpecialItem
            Public Type As TypeEnum

            Public Sub New(ByVal type As TypeEnum)
                Me.Type = type
            End Sub

            Public Overrides Function ToString() As String
                Return String.Format("({0})", WeldeMex.Aceit.Util.Enum.GetEnumWords(Me.Type))
            End Function

            Public Enum TypeEnum
                SelectAll
                Blanks
            End Enum

            Public Overridable ReadOnly Property IncludeInCount() As Boolean
                Get
                    Return Type <> TypeEnum.SelectAll
                End Get
            End Property
        End Class

        Private Class HelperWindow
            Inherits NativeWindow

            Public CheckBoxes As Boolean = True
            ''' <summary>
            ''' OnDrawItem sets this to the index of the entry last drawn with focus, for keyboard
            ''' toggling. It stays -1 until an entry gets focus.
            ''' </summary>
            Public LastFocused As Integer = -1

            Private mOwner As MultiComboBox
            Private mOnCheckedChanged As CheckedDelegate

            Public Sub New(ByVal owner As MultiComboBox, ByVal onCheckedChanged As CheckedDelegate)
                mOwner = owner
                mOnCheckedChanged = onCheckedChanged
            End Sub

            Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
                If CheckBoxes Then
                    If m.Msg = WM_LBUTTONDOWN Then
                        Dim itemHeight As Integer = mOwner.ItemHeight
                        ' lParam packs the click position with X in the low word and Y in the high
                        ' word, and the Point constructor unpacks them.
                        Dim coordinates As New Point(m.LParam.ToInt32)
                        ' The callback runs only after the click is found to fall within the
                        ' list's rows. It toggles the owner's current SelectedIndex rather than
                        ' the computed row, and a True result keeps the base window procedure from
                        ' seeing the click.
                        If coordinates.Y >= 0 AndAlso coordinates.X >= 1 AndAlso
                           coordinates.Y \ itemHeight <= mOwner.Items.Count - 1 AndAlso
                           coordinates.Y \ itemHeight >= 0 AndAlso
                           mOnCheckedChanged(mOwner.SelectedIndex, False) Then Exit Sub
                    ElseIf m.Msg = WM_KEYDOWN Then
                        ' Space toggles the entry last drawn with focus. Other keys pass through.
                        If m.WParam.ToInt32 = VK_SPACE AndAlso
                           mOnCheckedChanged(LastFocused, True) Then Exit Sub
                    End If
                End If
                MyBase.WndProc(m)
            End Sub

            Delegate Function CheckedDelegate(ByVal index As Integer, ByVal keyboard As Boolean) As Boolean
        End Class
    End Class
End Namespace
