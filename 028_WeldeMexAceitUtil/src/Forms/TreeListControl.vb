' Hosts a tree view under a strip of list-view column headers so each tree node can show extra
' per-column text. Column 0 is the node's own Text, and higher column indexes are kept in
' mNodeValues keyed by node. On load, InitControl measures the native header height, UpdateStyle
' copies colors and font to the children, and Redraw reapplies the layout. Owner-drawn node
' painting and the optional left column panel both read text through the default NodeValue
' property. Resizing, expanding, collapsing, selecting and column width changes all route back
' through Redraw and UpdateLayout.
Imports System.Runtime.InteropServices

Namespace Forms
Partial Public Class TreeListControl
    Inherits UserControl

    ''' <summary>
    ''' LVM_GETHEADER is the list-view message (base &amp;H1000 plus 31) sent to get the window
    ''' handle of the list view's embedded header control.
    ''' </summary>
    Private ReadOnly LVM_FIRST As UInt32 = &H1000
    Private ReadOnly LVM_GETHEADER As UInt32 = LVM_FIRST + 31

    Private mColumnLeft As Integer = 0
    ''' <summary>
    ''' True keeps the tree docked full width and draws every column's text in each row; False
    ''' shifts the tree right and lets LeftColumnPanel paint column 1 beside it.
    ''' </summary>
    Private mExtraColumnsOnRight As Boolean = True

    ''' <summary>
    ''' Per-node map from column index (1 and up) to text; column 0 is never stored here because it
    ''' is the node's Text. Inner dictionaries are created on first read or write through NodeValue.
    ''' </summary>
    Private mNodeValues As New Dictionary(Of TreeNode, Dictionary(Of Integer, String))

#Region "DLLImports"

    ''' <summary>
    ''' Fills the RECT in screen coordinates; InitControl only uses Bottom minus Top, so the screen
    ''' origin does not matter.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowRect")> _
    Private Shared Function GetWindowRect(ByVal hWnd As HandleRef, ByRef lpRect As RECT) As Boolean
    End Function

    'Use SendMessage() to understand this, best explanation ever
    Private Declare Auto Function SendMessage Lib "user32.dll" _
        (ByVal hWnd As IntPtr, ByVal Msg As UInt32, _
        ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' InitControl runs first so the header row height is fixed before colors are copied and the
    ''' layout is applied.
    ''' </summary>
    Private Sub OnControlLoad(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        InitControl()
        UpdateStyle()
        Redraw()
    End Sub

    Private Sub InitControl()
        'Startup UI stuff

#Region "Header Setup"

        Headers.BorderStyle = BorderStyle.None
        Headers.View = View.Details
        Headers.TabStop = False
        Headers.Visible = True
        Headers.Scrollable = False

        'For some reason the listview renders its height as 14 pixels, even if docked to fill and parent is 200 pixels high

        'The solution? Make the listview as large as possible, let sendmessage() get the
        'minimum height of the listview, and then re-Dock the header

        ScrollingHeaderPanel.Height = 100
        Headers.Columns.Insert(0, "Temp") 'Don't know why, but the headers won't even render unless it has one column
        Headers.Dock = DockStyle.None

        'Now set the row to autosized
        TableLayoutPanel.RowStyles(0).SizeType = SizeType.Absolute
        ' Returns the header child window of the list view, or zero if none exists. In that case
        ' row 0 keeps whatever absolute height it already had.
        Dim lpHeader As IntPtr = SendMessage(Headers.Handle, LVM_GETHEADER, IntPtr.Zero, IntPtr.Zero)

        If Not lpHeader = IntPtr.Zero Then
            Dim lpRect As New RECT
            Dim hWnd As New HandleRef(New Object, lpHeader)
            GetWindowRect(hWnd, lpRect)
            ' For example, a header window spanning screen Top 120 to Bottom 144 makes row 0
            ' exactly 24 pixels tall.
            TableLayoutPanel.RowStyles(0).Height = lpRect.Bottom - lpRect.Top
        End If

        ' Row 1 holds the tree area and sizes itself once the header row is fixed.
        TableLayoutPanel.RowStyles(1).SizeType = SizeType.AutoSize
        TableLayoutPanel.RowStyles(1).Height = 100

        'Remove the temporary header
        Headers.Columns.RemoveAt(0)
        ' Re-docking happens only after the height has been read and the temporary column removed,
        ' so the measurement is taken from the undocked, enlarged list view.
        Headers.Dock = DockStyle.Fill
        ListPanel.Dock = DockStyle.Fill
        ScrollingHeaderPanel.Dock = DockStyle.Fill
#End Region

#Region "TreeView Setup"

        'TreeView specific defaults
        TreeView.BorderStyle = BorderStyle.None
        TreeView.Visible = True
        TreeView.SendToBack() 'Try to get the paint event center aligned
        TreeView.FullRowSelect = True
        TreeView.Visible = True
        TreeView.HideSelection = False
        TreeView.TabStop = True
        TreeView.Scrollable = True
        ' OwnerDrawText makes the tree raise DrawNode, so OnTreeViewDrawNode paints the text of
        ' every column. The tree still draws its own lines and expand glyphs.
        TreeView.DrawMode = TreeViewDrawMode.OwnerDrawText

#End Region

    End Sub

    ''' <summary>
    ''' Called from OnControlLoad. The children take this control's colors and font at that moment.
    ''' </summary>
    Private Sub UpdateStyle()
        'Changes the color and font based on the form
        ListPanel.ForeColor = Me.ForeColor
        TreeView.ForeColor = Me.ForeColor
        Headers.ForeColor = Me.ForeColor

        ListPanel.BackColor = Me.BackColor
        TreeView.BackColor = Me.BackColor
        Headers.BackColor = Me.BackColor

        Headers.Font = Me.Font
        ListPanel.Font = Me.Font
        TreeView.Font = Me.Font
    End Sub

    ''' <summary>
    ''' Sums the widths of every header. Returns 0 when there are no columns.
    ''' </summary>
    Private Function GetColumnHeadersWidth() As Integer
        'Get the combined width of all the columns
        Dim width As Integer = 0
        For Each header As ColumnHeader In Columns
            width += header.Width
        Next

        Return width
    End Function

    ''' <summary>
    ''' Invalidating the tree also raises TreeView.Invalidated, whose handler calls UpdateLayout, so
    ''' the layout is applied both through that event and through the direct call below.
    ''' </summary>
    Private Sub Redraw()
        'Forces a re-draw of the control, should be 
        'called whenever appearance changes or the control state changes

        Me.TreeView.Invalidate(New Rectangle(0, 0, Me.TreeView.Width, Me.TreeView.Height))
        UpdateLayout()
    End Sub

#Region "Tree View Methods"
    Private Sub OnTreeViewInvalidated(ByVal sender As Object, ByVal e As System.Windows.Forms.InvalidateEventArgs) Handles TreeView.Invalidated
        'A manual update is needed here since
        'deleting items messes up the scroll bar
        UpdateLayout()
    End Sub

    ''' <summary>
    ''' UpdateLayout is driven by mExtraColumnsOnRight and by the current column widths. It is safe
    ''' to call repeatedly because the Dock assignments are guarded.
    ''' </summary>
    Private Sub UpdateLayout()
        'Sets the treeview and containing panels and their anchor properties and dock 
        'properties to match the layout mode. Calls any anchoring and layout suspension
        'that is needed. 

        If mExtraColumnsOnRight = True Then
            ' The guard avoids reassigning Dock, which would trigger another layout pass on each
            ' call.
            If Not TreeView.Dock = DockStyle.Fill Then
                TreeView.Dock = DockStyle.Fill
            End If
            Exit Sub
        Else
            ' Left mode needs at least two columns. With zero or one column, the tree and panel
            ' keep their current placement.
            If Me.Columns.Count > 1 Then
                ' Everything except the last column goes to the left panel. For example, widths
                ' 120, 80 and 200 give 400 - 200 = 200, so the panel covers x 0 to 200 and the
                ' tree starts at x 200.
                Dim leftColumnWidth = Me.GetColumnHeadersWidth() - Me.Columns(Me.Columns.Count - 1).Width
                If Not TreeView.Dock = DockStyle.None Then
                    TreeView.Dock = DockStyle.None
                    ' Anchoring all four sides keeps the tree stretching with its parent between
                    ' UpdateLayout calls.
                    TreeView.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                End If
                TreeView.Location = New Point(leftColumnWidth, 0)
                TreeView.Height = TreeView.Parent.Height
                TreeView.Width = TreeView.Parent.Width - leftColumnWidth

                LeftColumnPanel.Location = New Point(0, 0)
                LeftColumnPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left
                LeftColumnPanel.Height = LeftColumnPanel.Parent.Height
                LeftColumnPanel.Width = leftColumnWidth
                ' Using the tree's background color keeps the seam between the panel and the tree
                ' invisible.
                LeftColumnPanel.BackColor = TreeView.BackColor
                ' Forces OnLeftColumnPanelPaint to redraw the column 1 text for the new size.
                LeftColumnPanel.Invalidate()
            End If
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' The panel has no scrolling of its own. It rebuilds the rows from the tree's topmost
    ''' displayed node and draws each row's column 1 text one ItemHeight apart, so it stays aligned
    ''' with the tree's rows.
    ''' </summary>
    Private Sub OnLeftColumnPanelPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles LeftColumnPanel.Paint
        'Cheating... I'm not really sure how to handle this scrolling stuff, so we just copy the text from the right side of the tree view.
        '(which is really already updated) paint it to a buffer, and copy it into this picture

        Using buffer As New Bitmap(LeftColumnPanel.Width, LeftColumnPanel.Height)
            Using g As Graphics = Graphics.FromImage(buffer)
                g.Clear(LeftColumnPanel.BackColor)

                If Me.TreeView.Nodes.Count > 0 Then
                    ' GetNodeAt(0, 0) is the node at the top of the tree's client area. Its
                    ' position in the visible-node list is the first row to draw.
                    Dim top As TreeNode = Me.TreeView.GetNodeAt(0, 0)
                    Dim visNodes As List(Of TreeNode) = Me.VisibleTreeNodes
                    Dim top_index As Integer = visNodes.IndexOf(top)
                    ' For example, a tree 200 pixels high with ItemHeight 16 gives 200 \ 16 = 12,
                    ' so up to 13 rows are drawn (top_index through top_index + 12). The last row
                    ' may be partly cut off. Math.Min stops the loop at the last visible node.
                    Dim index_max As Integer = top_index + (Me.TreeView.Height \ Me.TreeView.ItemHeight)

                    Dim y As Integer = 0
                    For i = top_index To Math.Min(index_max, visNodes.Count - 1)
                        Using textBrush As New SolidBrush(Me.TreeView.ForeColor)
                            ' Me(node, 1) reads column 1. It yields an empty string, and creates
                            ' an empty entry, when the node has no value there.
                            g.DrawString(Me(visNodes(i), 1), Me.TreeView.Font, textBrush, 0, y)
                        End Using
                        y += Me.TreeView.ItemHeight
                    Next
                End If
            End Using

            ' The whole column is drawn into the bitmap first and then copied in one DrawImage
            ' call.
            e.Graphics.DrawImage(buffer, 0, 0)
        End Using
    End Sub

    ''' <summary>
    ''' Wheel scrolling changes which node is at the top, so the left panel must repaint to stay
    ''' aligned.
    ''' </summary>
    Private Sub TreeView_MouseWheel(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TreeView.MouseWheel
        Me.LeftColumnPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' Raised by the nested tree class after a WM_VSCROLL message, once the scroll position has
    ''' already changed.
    ''' </summary>
    Private Sub TreeView_VerticalScroll(ByVal sender As TreeView) Handles TreeView.VerticalScroll
        Me.LeftColumnPanel.Invalidate()
    End Sub

    ''' <summary>
    ''' A selection change moves the highlighted row, so the whole tree is repainted.
    ''' </summary>
    Private Sub TreeView_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView.AfterSelect
        Me.Redraw()
    End Sub

    Private Sub OnTreeViewDrawNode(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles TreeView.DrawNode
        Dim bounds As Rectangle = e.Bounds
        Dim fullBounds As New Rectangle(bounds.X, e.Bounds.Y, e.Bounds.Width, e.Bounds.Height)
        Dim g As Graphics = e.Graphics
        ' dest runs from the start of the node's text to the tree's right edge, so the row
        ' background covers the extra columns too.
        Dim dest As New Rectangle(fullBounds.Left, fullBounds.Top, Me.TreeView.Width - fullBounds.Left, fullBounds.Height)

        'Create colors from defaults
        Dim foreground As New SolidBrush(Me.ForeColor)
        Dim background As New SolidBrush(Me.BackColor)

        ' The default brushes are disposed before being replaced. Focused selection uses Highlight
        ' colors; unfocused selection uses Control colors, so the selection stays visible while
        ' HideSelection is False.
        If e.Node.IsSelected Then
            foreground.Dispose()
            background.Dispose()
            If TreeView.Focused Then
                'Change colors for highlighted line
                foreground = New SolidBrush(Color.FromKnownColor(KnownColor.HighlightText))
                background = New SolidBrush(Color.FromKnownColor(KnownColor.Highlight))
            Else
                foreground = New SolidBrush(Color.FromKnownColor(KnownColor.ControlText))
                background = New SolidBrush(Color.FromKnownColor(KnownColor.Control))
            End If
        End If

        Dim left As Integer = dest.X
        'Loop all the columns
        For c As Integer = IIf(Me.mExtraColumnsOnRight, 0, Me.Columns.Count - 1) To Me.Columns.Count - 1
            ' In left mode the single pass reads index 0, the node's own Text. This is drawn in
            ' the tree, which sits over the last column.
            Dim text As String = Me(e.Node, IIf(Me.mExtraColumnsOnRight, c, 0))

            'draw background
            g.FillRectangle(background, left, dest.Y, Me.TreeView.Width - left, dest.Height)

            g.DrawString(text, Me.Font, foreground, left, dest.Y)

            ' After column 0, left becomes an absolute offset that ignores the node's indent. For
            ' example, with text starting at X 38 and widths 150 and 100, column 0 is drawn at 38,
            ' column 1 at 150 and column 2 at 250, so extra columns line up with the headers at
            ' any depth.
            If c = 0 Then
                left = Me.Columns(c).Width
            ElseIf c > 0 Then
                left += Me.Columns(c).Width
            End If
        Next

        foreground.Dispose()
        background.Dispose()


    End Sub
#End Region

#Region "Column Header Methods"
    ''' <summary>
    ''' When the new total exceeds the control width, the changed column shrinks by the excess, with
    ''' a floor of 0. For example, a control 500 wide with widths 200, 150 and 200 has a total of
    ''' 550, so the third column becomes 150. The Width assignment raises this event again, but the
    ''' total then fits.
    ''' </summary>
    Private Sub OnColumnWidthChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangedEventArgs) Handles Headers.ColumnWidthChanged
        If Me.GetColumnHeadersWidth() > Me.Width Then
            Me.Columns(e.ColumnIndex).Width = Math.Max(0, Me.Columns(e.ColumnIndex).Width - (Me.GetColumnHeadersWidth() - Me.Width))
        End If
        UpdateLayout()
        Refresh()
    End Sub

    ''' <summary>
    ''' The proposed total swaps the column's old width for the new one. For example, a control 400
    ''' wide, other columns summing to 250, old width 100 and new width 200 give 450, so NewWidth is
    ''' cut to 150.
    ''' </summary>
    Private Sub OnColumnWidthChanging(ByVal sender As Object, ByVal e As System.Windows.Forms.ColumnWidthChangingEventArgs) Handles Headers.ColumnWidthChanging
        Dim proposedTotal As Integer = Me.GetColumnHeadersWidth()
        proposedTotal -= Me.Columns(e.ColumnIndex).Width
        proposedTotal += e.NewWidth
        If proposedTotal > Me.Width Then
            e.NewWidth = Math.Max(0, e.NewWidth - (proposedTotal - Me.Width))
        End If

        Me.Redraw()
    End Sub
#End Region

    Private Sub OnControlResize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.Redraw()
    End Sub

    ''' <summary>
    ''' Collapsing or expanding changes the visible-node list that the left panel maps rows onto.
    ''' </summary>
    Private Sub OnAfterTreeCollapse(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView.AfterCollapse
        Me.Redraw()
    End Sub

    Private Sub OnAfterTreeExpand(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeView.AfterExpand
        Me.Redraw()
    End Sub

    ''' <summary>
    ''' Depth-first pre-order: each root is followed by all its descendants, including those under
    ''' collapsed nodes. An empty tree gives an empty list.
    ''' </summary>
    Public Function GetAllNodes() As List(Of TreeNode)
        Dim ret As New List(Of TreeNode)

        For Each node As TreeNode In Tree.Nodes
            ret.Add(node)
            ret.AddRange(GetAllNodes(node))
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Returns only the descendants of parent, not parent itself.
    ''' </summary>
    Public Function GetAllNodes(ByVal parent As TreeNode) As List(Of TreeNode)
        Dim ret As New List(Of TreeNode)

        For Each node As TreeNode In parent.Nodes
            ret.Add(node)
            ret.AddRange(GetAllNodes(node))
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Default property, so Me(node, i) reads or writes a column. Any index of 0 or below,
    ''' negatives included, maps to node.Text. A Nothing node reads as an empty string and ignores
    ''' writes. Reading a missing column stores an empty string for it.
    ''' </summary>
    Default Public Property NodeValue(ByVal node As TreeNode, ByVal index As Integer) As String
        Get
            If Not node Is Nothing Then
                If index <= 0 Then
                    Return node.Text
                Else
                    If Not mNodeValues.ContainsKey(node) Then
                        mNodeValues.Add(node, New Dictionary(Of Integer, String))
                    End If

                    If Not mNodeValues(node).ContainsKey(index) Then
                        mNodeValues(node).Add(index, String.Empty)
                    End If

                    Return mNodeValues(node)(index)
                End If
            Else
                Return String.Empty
            End If
        End Get
        Set(ByVal value As String)
            If Not node Is Nothing Then
                If (index <= 0) Then
                    node.Text = value
                Else
                    If Not mNodeValues.ContainsKey(node) Then
                        mNodeValues.Add(node, New Dictionary(Of Integer, String))
                    End If

                    If Not mNodeValues(node).ContainsKey(index) Then
                        mNodeValues(node).Add(index, String.Empty)
                    End If

                    mNodeValues(node)(index) = value
                End If
            End If
        End Set
    End Property

''' <summary>
''' Returns the header list view's own collection, so adding, removing or resizing columns here
''' directly drives layout and drawing.
''' </summary>
Public ReadOnly Property Columns() As ListView.ColumnHeaderCollection
    Get
        Return Me.Headers.Columns
    End Get
End Property

''' <summary>
''' The left panel is shown only in left mode. Redraw then reapplies the matching layout.
''' </summary>
Public Property ExtraColumnsOnRight() As Boolean
    Get
        Return mExtraColumnsOnRight
    End Get
    Set(ByVal value As Boolean)
        mExtraColumnsOnRight = value
        LeftColumnPanel.Visible = Not value
        Redraw()
    End Set
End Property

''' <summary>
''' Exposes the inner tree so callers can add nodes and handle its events.
''' </summary>
Public ReadOnly Property Tree() As TreeView
    Get
        Return TreeView
    End Get
End Property

''' <summary>
''' Follows NextVisibleNode from the first root, so it lists every node whose ancestors are all
''' expanded, in display order, regardless of scroll position. An empty tree gives an empty list.
''' </summary>
Private ReadOnly Property VisibleTreeNodes() As List(Of TreeNode)
    Get
        Dim list As New List(Of TreeNode)
        If Me.TreeView.Nodes.Count > 0 Then
            Dim n As TreeNode = Me.TreeView.Nodes(0)

            Do
                list.Add(n)
                n = n.NextVisibleNode
            Loop Until n Is Nothing
        End If

        Return list
    End Get
End Property

''' <summary>
''' The fields _Left, _Top, _Right and _Bottom are declared in that order as Int32, matching the
''' Win32 RECT layout that GetWindowRect fills by reference.
''' </summary>
Private Structure RECT
    Public Sub New(ByVal Rectangle As Rectangle)
        Me.New(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
    End Sub

    Public Sub New(ByVal Left As Int32, ByVal Top As Int32, ByVal Right As Int32, ByVal Bottom As Int32)
        Me._Left = Left
        Me._Top = Top
        Me._Right = Right
        Me._Bottom = Bottom
    End Sub

    Public Property X As Int32
        Get
            Return _Left
        End Get
        Set(ByVal value As Int32)
            _Left = value
        End Set
    End Property
    Public Property Y As Int32
        Get
            Return _Top
        End Get
        Set(ByVal value As Int32)
            _Top = value
        End Set
    End Property


    Public Property Left As Int32
        Get
            Return _Left
        End Get
        Set(ByVal value As Int32)
            _Left = value
        End Set
    End Property
    Public Property Top As Int32
        Get
            Return _Top
        End Get
        Set(ByVal value As Int32)
            _Top = value
        End Set
    End Property
    Public Property Right As Int32
        Get
            Return _Right
        End Get
        Set(ByVal value As Int32)
            _Right = value
        End Set
    End Property
    Public Property Bottom As Int32
        Get
            Return _Bottom
        End Get
        Set(ByVal value As Int32)
            _Bottom = value
        End Set
    End Property
    ''' <summary>
    ''' Height and Width are derived from the edges. Setting them moves Bottom or Right and keeps
    ''' Top or Left.
    ''' </summary>
    Public Property Height As Int32
        Get
            Return _Bottom - _Top
        End Get
        Set(ByVal value As Int32)
            _Bottom = value + _Top
        End Set
    End Property
    Public Property Width As Int32
        Get
            Return _Right - _Left
        End Get
        Set(ByVal value As Int32)
            _Right = value + _Left
        End Set
    End Property
    Public Property Location As System.Drawing.Point
        Get
            Return New System.Drawing.Point(Left, Top)
        End Get
        Set(ByVal value As System.Drawing.Point)
            _Left = value.X
            _Top = value.Y
        End Set
    End Property

    Public Property Size As System.Drawing.Size
        Get
            Return New System.Drawing.Size(Width, Height)
        End Get
        Set(ByVal value As System.Drawing.Size)
            _Right = value.Width + _Left
            _Bottom = value.Height + _Top
        End Set
    End Property

    ''' <summary>
    ''' Converting to Rectangle turns the edges into width and height; converting back rebuilds the
    ''' edges from Right and Bottom.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal Rectangle As RECT) As Rectangle
        Return New Rectangle(Rectangle.Left, Rectangle.Top, Rectangle.Width, Rectangle.Height)
    End Operator
    Public Shared Widening Operator CType(ByVal Rectangle As Rectangle) As RECT
        Return New RECT(Rectangle.Left, Rectangle.Top, Rectangle.Right, Rectangle.Bottom)
    End Operator
    Public Shared Operator =(ByVal Rectangle1 As RECT, ByVal Rectangle2 As RECT) As Boolean
        Return Rectangle1.Equals(Rectangle2)
    End Operator
    Public Shared Operator <>(ByVal Rectangle1 As RECT, ByVal Rectangle2 As RECT) As Boolean
        Return Not Rectangle1.Equals(Rectangle2)
    End Operator
    Public Overrides Function ToString() As String
        Return "{Left: " & _Left & "; " & "Top: " & _Top & "; Right: " & _Right & "; Bottom: " & _Bottom & "}"
    End Function
    Public Overloads Function Equals(ByVal Rectangle As RECT) As Boolean
        Return Rectangle.Left = _Left AndAlso Rectangle.Top = _Top AndAlso Rectangle.Right = _Right AndAlso Rectangle.Bottom = _Bottom
    End Function
    ''' <summary>
    ''' A Rectangle is compared after conversion. For example, Rectangle(10, 20, 30, 40) equals
    ''' RECT(10, 20, 40, 60).
    ''' </summary>
    Public Overrides Function Equals(ByVal [Object] As Object) As Boolean
        If TypeOf [Object] Is RECT Then
            Return Equals(DirectCast([Object], RECT))
        ElseIf TypeOf [Object] Is Rectangle Then
            Return Equals(New RECT(DirectCast([Object], Rectangle)))
        End If

        Return False
    End Function

    Private _Left As Int32
    Private _Top As Int32
    Private _Right As Int32
    Private _Bottom As Int32

End Structure

#Region "Nested classes"
''' <summary>
''' A TreeView subclass that requests double buffering and raises scroll and selection events that
''' the base control does not expose.
''' </summary>
Private Class BufferedTree
    Inherits TreeView

    Private ReadOnly TV_FIRST As Integer
    Private ReadOnly TVM_SETBKCOLOR As Integer
    Private ReadOnly TVM_SETEXTENDEDSTYLE As Integer
    Private ReadOnly TVS_EX_DOUBLEBUFFER As Integer
    Private ReadOnly WM_PRINTCLIENT As Integer
    Private ReadOnly PRF_CLIENT As Integer

    Private Const WM_VSCROLL As Integer = &H115
    Private Const WM_HSCROLL As Integer = &H114

    <DllImport("user32.dll")> Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    Public Sub New()
        TV_FIRST = &H1100
        TVM_SETBKCOLOR = TV_FIRST + 29
        TVM_SETEXTENDEDSTYLE = TV_FIRST + 44
        TVS_EX_DOUBLEBUFFER = &H4
        WM_PRINTCLIENT = &H318
        PRF_CLIENT = &H4

        ' On systems before NT 6, UserPaint is also enabled, so OnPaint renders the native tree
        ' into the buffered Graphics itself.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        If Not IsWinVista Then SetStyle(ControlStyles.UserPaint, True)
    End Sub

    Private ReadOnly Property IsWinXP() As Boolean
        Get
            Dim osi As OperatingSystem = System.Environment.OSVersion
            ' Returns False for non-NT platforms and for NT 5.x other than 5.1. For example, 5.0
            ' gives False, while 5.1 and any 6.x or later give True.
            If osi.Platform <> PlatformID.Win32NT OrElse (osi.Version.Major <= 5 AndAlso (osi.Version.Major <> 5 OrElse osi.Version.Minor <> 1)) Then Return False
            Return True
        End Get
    End Property

    Private ReadOnly Property IsWinVista() As Boolean
        Get
            Dim osi As OperatingSystem = System.Environment.OSVersion
            ' True for NT version 6 or later.
            If osi.Platform <> PlatformID.Win32NT OrElse osi.Version.Major < 6 Then Return False
            Return True
        End Get
    End Property

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' The base handler runs first, so VerticalScroll and HorizontalScroll handlers see the new
        ' scroll position.
        MyBase.WndProc(m)
        Select Case m.Msg
            Case WM_VSCROLL
                RaiseEvent VerticalScroll(Me)
            Case WM_HSCROLL
                RaiseEvent HorizontalScroll(Me)
        End Select
    End Sub

    ''' <summary>
    ''' SelectionInvalidated fires after every click and key press, whether or not the selection
    ''' actually changed.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As EventArgs)
        MyBase.OnClick(e)
        RaiseEvent SelectionInvalidated()
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        RaiseEvent SelectionInvalidated()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' With UserPaint set, the native control would not paint itself. WM_PRINTCLIENT with
        ' PRF_CLIENT asks the default window procedure to draw the client area into the Graphics'
        ' device context, which must be released before the base OnPaint uses that Graphics.
        If GetStyle(ControlStyles.UserPaint) Then
            Dim m = New Message
            m.HWnd = Handle
            m.Msg = WM_PRINTCLIENT
            m.WParam = e.Graphics.GetHdc()
            m.LParam = New IntPtr(PRF_CLIENT)
            DefWndProc(m)
            e.Graphics.ReleaseHdc(m.WParam)
        End If
        MyBase.OnPaint(e)
    End Sub

    Protected Overrides Sub OnHandleCreated(ByVal e As System.EventArgs)
        MyBase.OnHandleCreated(e)

        UpdateExtendedStyles()

        ' The background color is pushed to the native control only when IsWinXP is False, that
        ' is, on NT versions other than 5.1 and below 6.
        If Not IsWinXP Then SendMessage(Me.Handle, TVM_SETBKCOLOR, IntPtr.Zero, New IntPtr(ColorTranslator.ToWin32(BackColor)))
    End Sub

    ''' <summary>
    ''' wParam is the mask of extended bits to change and lParam their new values. When
    ''' DoubleBuffered is False, no message is sent at all.
    ''' </summary>
    Private Sub UpdateExtendedStyles()
        Dim exStyle = 0
        If DoubleBuffered Then exStyle = exStyle Or TVS_EX_DOUBLEBUFFER

        If exStyle <> 0 Then SendMessage(Me.Handle, TVM_SETEXTENDEDSTYLE, New IntPtr(TVS_EX_DOUBLEBUFFER), New IntPtr(exStyle))
    End Sub

    ''' <summary>
    ''' Raised from WndProc after WM_VSCROLL and WM_HSCROLL; the outer control handles
    ''' VerticalScroll to repaint its left panel.
    ''' </summary>
    Public Event VerticalScroll(ByVal sender As TreeView)
    Public Event HorizontalScroll(ByVal sender As TreeView)

    Public Event SelectionInvalidated()

End Class
#End Region

End Class
End Namespace
