' Shows a two-dimensional table of text in a DataGridView that runs in virtual mode. Subclasses
' supply the row and column counts, how many leading rows and columns are headers, how many
' leading columns are frozen, and the text of each cell. OnLoad reads these counts once to size
' the grid, style the header rows and columns and widen the leading columns. After that the grid
' pulls each cell's text through GetValueText as it draws, so the counts must be settled before
' the form loads.
Option Compare Text

Imports System.ComponentModel

Namespace Forms
    Partial Public MustInherit Class GridForm

        Public MustOverride ReadOnly Property Values(ByVal orientation As MatrixItemEnum) As Integer
        Public ReadOnly Property Values() As Integer
            Get
                ' Total cell count, which OnLoad uses only to detect an empty table; for example,
                ' 3 rows by 4 columns gives 12, while 0 in either dimension gives 0 and OnLoad
                ' then leaves the grid unset.
                Return Values(MatrixItemEnum.Row) * Values(MatrixItemEnum.Column)
            End Get
        End Property
        Public Overridable ReadOnly Property ValueHeaders(ByVal orientation As MatrixItemEnum) As Integer
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' OnLoad uses the column value only to decide how many leading columns it measures and
        ''' widens, together with the header columns.
        ''' </summary>
        Public Overridable ReadOnly Property Frozen(ByVal orientation As MatrixItemEnum) As Integer
            Get 'to be overwridden as needed.
                Return 0
            End Get
        End Property
        Public MustOverride Function GetValueText(ByVal row As Integer, ByVal column As Integer) As String

        Public Sub New(ByVal caption As String, ByVal icon As Icon)
            MyBase.New(caption, icon)
            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub
        Public Sub New(ByVal id As String, ByVal caption As String, ByVal icon As Icon)
            MyBase.New(id, caption, icon)
            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub
        Public Sub New(ByVal size As Size, ByVal caption As String, ByVal icon As Icon)
            MyBase.New(size, caption, icon)
            'This call is required by the Windows Form Designer.
            InitializeComponent()
        End Sub
        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            MyBase.OnLoad(e)
            Me.SetDisplayControl(GridView)
            ' In virtual mode the grid stores no cell values and asks for each cell it shows
            ' through CellValueNeeded, which OnCellValueNeeded handles.
            GridView.VirtualMode = True
            If Values > 0 Then
                GridView.Columns.Clear()
                GridView.ColumnCount = Values(MatrixItemEnum.Column)
                GridView.RowCount = Values(MatrixItemEnum.Row)
                For i As Integer = 0 To GridView.ColumnCount - 1
                    GridView.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
                Next
                Dim vh As Integer = Me.ValueHeaders(MatrixItemEnum.Row)
                If vh > 0 Then
                    For i As Integer = 0 To vh - 1
                        ' The first vh rows take the column-header style, so value rows that carry
                        ' headings look like the grid's own header.
                        GridView.Rows(i).DefaultCellStyle = GridView.ColumnHeadersDefaultCellStyle
                        GridView.AutoResizeRow(i)
                    Next
                End If

                Dim fcc As Integer = Me.Frozen(MatrixItemEnum.Column)
                Dim vhc As Integer = Me.ValueHeaders(MatrixItemEnum.Column)
                If vhc > 0 OrElse fcc > 0 Then
                    ' The loop covers the larger of the header and frozen column counts; for
                    ' example, 1 header column and 3 frozen columns give columns 0 to 2, with
                    ' column 0 in header style and columns 1 and 2 aligned bottom-left.
                    For j As Integer = 0 To Math.Max(vhc, fcc) - 1
                        Dim vhh As Boolean = j < vhc
                        If vhh Then
                            GridView.Columns(j).DefaultCellStyle = GridView.RowHeadersDefaultCellStyle
                        Else
                            GridView.Columns(j).DefaultCellStyle.Alignment = DataGridViewContentAlignment.BottomLeft
                        End If

                        ' Widths are measured from the header rows plus at most ten value rows;
                        ' for example, vh 2 with 50 rows samples 12 rows, and with 5 rows only 5.
                        Dim nval As Integer = Math.Min(10 + vh, GridView.RowCount)

                        Dim colWidth As Integer
                        ' Any exception while measuring leaves this column's width unchanged, and
                        ' the loop goes on with the next column.
                        Try
                            Dim fnt As Font = New Font(GridView.Columns(j).DefaultCellStyle.Font, Generics.IIf(Of FontStyle)(vhh OrElse vh > 0, FontStyle.Bold, FontStyle.Regular))
                            Using gr As Graphics = GridView.CreateGraphics
                            colWidth = 0
                            For i As Integer = 0 To nval - 1
                                Dim txt As String = Me.GetValueText(i, j)
                                If txt <> String.Empty Then
                                    ' Past the header rows of a plain column, later rows are
                                    ' measured in regular weight.
                                    If Not vhh AndAlso i >= vh Then
                                        fnt.Dispose()
                                        fnt = New Font(GridView.Columns(j).DefaultCellStyle.Font, FontStyle.Regular)
                                    End If
                                    colWidth = Math.Max(colWidth, CType(gr.MeasureString(txt, fnt).Width, Integer))
                                End If
                            Next
                            fnt.Dispose()
                            End Using
                            ' Columns are only widened to fit the measured text, never narrowed.
                            If GridView.Columns(j).Width < colWidth Then
                                GridView.Columns(j).Width = colWidth
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                End If
            End If
        End Sub

        Private Sub OnCellValueNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValueEventArgs) Handles GridView.CellValueNeeded
            ' The grid calls this for each cell it needs, and the text is fetched from
            ' GetValueText every time with no caching here.
            e.Value = Me.GetValueText(e.RowIndex, e.ColumnIndex)
        End Sub
    End Class
End Namespace
