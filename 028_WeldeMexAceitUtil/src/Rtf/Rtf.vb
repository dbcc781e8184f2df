' Holds an in-memory model of rich-text content: RtfSections keeps RtfSection entries in order,
' each carrying text, formatting fields or an RtfTable, and RtfFonts is a string list with an
' integer DefaultFont. RtfTable stores a two-dimensional cell grid with row-height and
' column-width arrays. Raising RowCount or ColumnCount grows those arrays and fills the new slots
' with fresh cells, while lowering a count leaves arrays and cells in place, so the counts mark
' the live area. Cloning runs from a section into its table, which copies its arrays but keeps the
' same RtfCell objects.
Option Compare Text

Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Namespace Rtf

#Region " Classes "

    Public Class RtfFonts
        Inherits System.Collections.Generic.List(Of String)

        Private mDefaultFont As Integer

        Public Property DefaultFont() As Integer
            Get
                Return mDefaultFont
            End Get
            Set(ByVal value As Integer)
                mDefaultFont = value
            End Set
        End Property
    End Class

    Public Class RtfSection

        Public SectionType As SectionTypeEnum = SectionTypeEnum.rtfSecTypeText
        Public Table As RtfTable
        Public Alignment As HorizontalAlignmentEnum = HorizontalAlignmentEnum.rtfAlignNone
        Public Text As String
        Public Bold As ValueSettingEnum
        Public Italic As ValueSettingEnum
        Public Underline As ValueSettingEnum
        Public FontSize As Single = -1
        Public FontNumber As Integer = -1
        Public LeftIndent As Integer = -1
        Public RightIndent As Integer = -1

        Private mIndex As Integer

        Public ReadOnly Property Index() As Integer
            Get
                Return Me.mIndex
            End Get
        End Property

        ''' <summary>
        ''' The table goes through RtfTable.Clone, so the copy gets its own grid and size arrays;
        ''' mIndex is not copied and stays 0 in the result.
        ''' </summary>
        Public Function Clone() As RtfSection
            Dim result As New RtfSection

            If Me.Table IsNot Nothing Then result.Table = Me.Table.Clone()
            result.SectionType = Me.SectionType
            result.Alignment = Me.Alignment
            result.Text = Me.Text
            result.Bold = Me.Bold
            result.Italic = Me.Italic
            result.Underline = Me.Underline
            result.FontSize = Me.FontSize
            result.FontNumber = Me.FontNumber
            result.LeftIndent = Me.LeftIndent
            result.RightIndent = Me.RightIndent

            Return result
        End Function

    End Class

    Public Class RtfSections
        Inherits System.Collections.Generic.List(Of RtfSection)

        ''' <summary>
        ''' A negative Index means append at Count, and a missing Section is replaced by a new one;
        ''' e.g. with three sections, Add(s) puts s at position 3 and Add(s, 0) puts it first and
        ''' shifts the rest. List.Insert throws ArgumentOutOfRangeException when Index is above
        ''' Count.
        ''' </summary>
        Public Function Add(Optional ByRef Section As RtfSection = Nothing, Optional ByVal Index As Integer = -1) As RtfSection
            Dim mySection As RtfSection

            If Index < 0 Then
                Index = Count
            End If

            If Section Is Nothing Then
                mySection = New RtfSection()
            Else
                mySection = Section
            End If

            Me.Insert(Index, mySection)

            Return mySection
        End Function

    End Class

    Public Class RtfTable

        ''' <summary>
        ''' Starts as a 1-by-1 grid holding Nothing; that slot only gets a cell once both counts
        ''' exceed zero, because whichever of RowCount and ColumnCount is raised second runs a fill
        ''' loop that covers it.
        ''' </summary>
        Private mCells(0, 0) As RtfCell
        Private mColumnWidths() As Integer
        Private mRowHeights() As Integer
        Private mRowCount As Integer
        Private mColumnCount As Integer

        '------------------------------------------------------------------------
        '   Id      : RTF_Table_004
        '   Purpose : Provides indexed access to Cell objects.
        '------------------------------------------------------------------------
        Default Public ReadOnly Property Cell(ByVal Row As Integer, ByVal Col As Integer) As RtfCell
            Get
                ' Indexes the array directly, so cells beyond RowCount or ColumnCount but inside
                ' the array bounds, left from a lowered count, are still reachable, and indexes
                ' outside the array throw.
                Return Me.mCells(Row, Col)
            End Get
        End Property

        Public Property RowHeight(ByVal rowIndex As Integer) As Integer
            Get
                If 0 <= rowIndex And rowIndex < Me.mRowCount Then
                    Return Me.mRowHeights(rowIndex)
                End If

                Return -1
            End Get
            Set(ByVal value As Integer)
                If 0 <= rowIndex And rowIndex < Me.mRowCount Then
                    Me.mRowHeights(rowIndex) = value
                End If
            End Set
        End Property

        Public Property ColumnWidth(ByVal columnIndex As Integer) As Integer
            Get
                If 0 <= columnIndex And columnIndex < Me.mColumnCount Then
                    Return Me.mColumnWidths(columnIndex)
                End If

                Return -1
            End Get
            Set(ByVal value As Integer)
                If 0 <= columnIndex And columnIndex < Me.mColumnCount Then
                    Me.mColumnWidths(columnIndex) = value
                End If
            End Set
        End Property

        Public Property RowCount() As Integer
            Get
                Return mRowCount
            End Get
            Set(ByVal value As Integer)
                ' Growing, e.g. a 2-by-3 table set to 5 rows: the heights array is extended to 5,
                ' the grid becomes bounds (4, 2), old rows 0-1 are copied back and rows 2-4 get
                ' new cells in columns 0-2. Lowering only changes mRowCount.
                If value > mRowCount Then
                    If mRowHeights Is Nothing OrElse value > mRowHeights.Length Then ReDim Preserve mRowHeights(value - 1)
                    ' ReDim Preserve can only resize the last dimension, so rows are grown by
                    ' copying the old grid into a fresh array; Max keeps rows beyond the new count
                    ' that an earlier lowering left behind.
                    Dim cells As RtfCell(,) = DirectCast(mCells.Clone, RtfCell(,))
                    ReDim mCells(System.Math.Max(value - 1, cells.GetUpperBound(0)), mCells.GetUpperBound(1))
                    For r As Integer = 0 To cells.GetUpperBound(0)
                        For c As Integer = 0 To cells.GetUpperBound(1)
                            mCells(r, c) = cells(r, c)
                        Next c
                    Next r
                    For c As Integer = 0 To ColumnCount - 1
                        ' Rows are filled from the old count upward, so a row that survived a
                        ' lowering gets a new cell rather than its old one.
                        For r As Integer = mRowCount To value - 1
                            mCells(r, c) = New RtfCell()
                        Next r
                    Next c
                End If
                mRowCount = value
            End Set
        End Property

        Public Property ColumnCount() As Integer
            Get
                Return mColumnCount
            End Get
            Set(ByVal value As Integer)
                If value > mColumnCount Then
                    ReDim Preserve mColumnWidths(value - 1)
                    ' Columns are the last dimension, so ReDim Preserve keeps the existing cells
                    ' here; only rows below RowCount get new cells.
                    ReDim Preserve mCells(mCells.GetUpperBound(0), value - 1)

                    For c As Integer = mColumnCount To value - 1
                        For r As Integer = 0 To RowCount - 1
                            mCells(r, c) = New RtfCell()
                        Next r
                    Next c
                End If

                mColumnCount = value
            End Set
        End Property

        Friend Property Cells() As RtfCell(,)
            Get
                ' Array.Clone is shallow, so callers get their own array holding the same RtfCell
                ' objects.
                Return DirectCast(mCells.Clone, RtfCell(,))
            End Get
            Set(ByVal value As RtfCell(,))
                ' The counts are taken from the array's bounds and raised first so the size arrays
                ' and fill loops run, then the grid is replaced by a shallow copy of value.
                Me.RowCount = value.GetUpperBound(0) + 1
                Me.ColumnCount = value.GetUpperBound(1) + 1
                mCells = DirectCast(value.Clone, RtfCell(,))
            End Set
        End Property

        Friend Property RowHeights() As Integer()
            Get
                Return DirectCast(mRowHeights.Clone, Integer())
            End Get
            Set(ByVal value As Integer())
                If value.Length < RowCount Then
                    Throw New ArgumentOutOfRangeException("Size of row height collection must be atleast as large as the number of rows.")
                End If
                mRowHeights = DirectCast(value.Clone, Integer())
            End Set
        End Property

        Friend Property ColumnWidths() As Integer()
            Get
                Return DirectCast(mColumnWidths.Clone, Integer())
            End Get
            Set(ByVal value As Integer())
                If value.Length < ColumnCount Then
                    Throw New ArgumentOutOfRangeException("Size of column width collection must be atleast as large as the number of columns.")
                End If
                mColumnWidths = DirectCast(value.Clone, Integer())
            End Set
        End Property

        Public Sub SetSize(ByVal rowCount As Integer, ByVal columnCount As Integer)
            Me.RowCount = rowCount
            Me.ColumnCount = columnCount
        End Sub

        Public Function Clone() As RtfTable
            Dim result As New RtfTable()

            ' Cells is set first so the copy's RowCount and ColumnCount, taken from the grid's
            ' bounds, exist before the RowHeights and ColumnWidths length checks run.
            result.Cells = mCells
            If mRowHeights IsNot Nothing Then result.RowHeights = mRowHeights
            If mColumnWidths IsNot Nothing Then result.ColumnWidths = mColumnWidths

            Return result
        End Function

    End Class

#End Region

End Namespace
