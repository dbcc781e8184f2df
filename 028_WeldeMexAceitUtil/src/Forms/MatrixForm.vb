' Shows a Matrix(Of T) in the GridForm grid: the matrix's row and column counts size the grid, its
' Text gives each cell, and HeaderRowCount and HeaderColumnCount say how many leading rows and
' columns get header styling.
Namespace Forms
Public Class MatrixForm(Of T)
    Inherits GridForm

    ''' <summary>
    ''' This field must not be Nothing by the time the form loads, because Values and GetValueText
    ''' use it without a check.
    ''' </summary>
    Private mData As Matrix(Of T)
    Private mFooter As String
    Public Sub New(ByVal caption As String, ByVal data As Matrix(Of T), ByVal footer As String)
        MyBase.New(caption, Drawing.Icons.LoadIcon(16, Drawing.IconEnum.Table))
        mData = data
        mFooter = footer
    End Sub
    Public Sub New(ByVal size As System.Drawing.Size, ByVal caption As String, ByVal data As Matrix(Of T), ByVal footer As String)
        MyBase.New(size, caption, Drawing.Icons.LoadIcon(16, Drawing.IconEnum.Table))
        mData = data
        mFooter = footer
    End Sub
    Public Sub New(ByVal id As String, ByVal caption As String, ByVal data As Matrix(Of T), ByVal footer As String)
        MyBase.New(id, caption, Drawing.Icons.LoadIcon(16, Drawing.IconEnum.Table))
        mData = data
        mFooter = footer
    End Sub

    ''' <summary>
    ''' Any orientation other than Row or Column counts as 0.
    ''' </summary>
    Public Overrides ReadOnly Property Values(ByVal orientation As MatrixItemEnum) As Integer
        Get
            If orientation = MatrixItemEnum.Column Then
                Return mData.ColumnCount
            ElseIf orientation = MatrixItemEnum.Row Then
                Return mData.RowCount
            Else : Return 0
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property ValueHeaders(ByVal orientation As MatrixItemEnum) As Integer
        Get
            If orientation = MatrixItemEnum.Column Then
                Return HeaderColumnCount
            ElseIf orientation = MatrixItemEnum.Row Then
                Return HeaderRowCount
            Else : Return 0
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property Footer() As String
        Get
            Return mFooter
        End Get
    End Property
    ''' <summary>
    ''' Set these before the form loads, because GridForm reads them only in OnLoad and later
    ''' changes restyle nothing.
    ''' </summary>
    Public Property HeaderRowCount() As Integer = 0
    Public Property HeaderColumnCount() As Integer = 0

    Public Overrides Function GetValueText(ByVal row As Integer, ByVal column As Integer) As String
        ' Header cells also come from the matrix's Text, so the headings must be stored in the
        ' matrix's own leading rows and columns.
        Return mData.Text(row, column)
    End Function
End Class
End Namespace
