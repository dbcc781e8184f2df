Option Compare Text

Imports WeldeMex.Aceit.Util.Xml

Public Class Matrix(Of T)
    Implements IDbNode

    Protected mCellFactory As CellFactoryDelegate
    Protected mToString As ToValueDelegate(Of String)

    Protected mRowCount As Integer
    Protected mColumnCount As Integer

    ''' <summary>
    ''' Cells are stored as (column, row), the reverse of the (row, column) order used by the public
    ''' indexers, so that ReDim Preserve in Resize can grow or shrink the row count, which is the
    ''' last dimension.
    ''' </summary>
    Protected mValues(,) As T
    ''' <summary>
    ''' Value given to every cell that a growing Resize adds; see InitializeCells.
    ''' </summary>
    Protected mInitializer As T

#Region " -- Constructors & Startup --------------------------------------------------------------"

    ''' <summary>
    ''' Uses the default string conversion and cell factory, and Nothing (the default of T) as the
    ''' initializer.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing, Nothing, Nothing)
    End Sub 'New

    Public Sub New(ByVal initializer As T)
        Me.New(initializer, Nothing, Nothing)
    End Sub 'New

    Public Sub New(ByVal initializer As T, ByVal cellFactory As CellFactoryDelegate)
        Me.New(initializer, cellFactory, Nothing)
    End Sub 'New

    ''' <summary>
    ''' Passing Nothing for a delegate leaves the choice between it and the matching overridable
    ''' method (CellFactory or GetCellString) to Util.Generics.AutoSelect.
    ''' </summary>
    Public Sub New(ByVal initializer As T, ByVal cellFactory As CellFactoryDelegate, ByVal toString As ToValueDelegate(Of String))
        MyBase.New()
        Me.mInitializer = initializer
        Me.mCellFactory = Util.Generics.AutoSelect(cellFactory, New CellFactoryDelegate(AddressOf Me.CellFactory))
        Me.mToString = Util.Generics.AutoSelect(toString, New ToValueDelegate(Of String)(AddressOf Me.GetCellString))
    End Sub 'New

    ''' <summary>
    ''' Copies size, initializer and cell contents, but the copy gets the default cell factory and
    ''' string conversion, not those of the source. The counts are read through the properties, so
    ''' the copy has the same dimensions and layout as the source.
    ''' </summary>
    Public Sub New(ByVal source As Matrix(Of T))
        Me.New()
        If source IsNot Nothing Then
            Me.mInitializer = source.mInitializer
            Me.mColumnCount = source.ColumnCount
            Me.mRowCount = source.RowCount
            If Me.mRowCount > 0 AndAlso Me.mColumnCount > 0 Then
                ' Allocated in the same (column, row) shape as the source, so Array.Copy of all
                ' elements keeps every cell at its own position.
                Me.mValues = New T(Me.mColumnCount - 1, Me.mRowCount - 1) {}
                System.Array.Copy(source.mValues, Me.mValues, source.mValues.Length)
            End If
        End If
    End Sub 'New

#End Region

#Region " -- Members -----------------------------------------------------------------------------"

#Region " -- Dimensions --------------------------------------------------------------------------"

    ''' <summary>
    ''' Setting this goes through Resize. Cells kept by the new size keep their values, and new
    ''' cells get the initializer.
    ''' </summary>
    Public Property ColumnCount() As Integer
        Get
            Return Me.mColumnCount
        End Get
        Set(ByVal value As Integer)
            Me.Resize(Me.mRowCount, value)
        End Set
    End Property

    Public Property RowCount() As Integer
        Get
            Return Me.mRowCount
        End Get
        Set(ByVal value As Integer)
            Me.Resize(value, Me.mColumnCount)
        End Set
    End Property

#End Region

#Region " -- Values ------------------------------------------------------------------------------"

    ''' <summary>
    ''' Both indices are checked against the current counts before the array is touched. The storage
    ''' is then indexed column first.
    ''' </summary>
    Default Public Overridable Property Value(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As T
        Get
            If rowIndex < 0 OrElse rowIndex >= Me.mRowCount Then
                Throw New ArgumentOutOfRangeException("rowIndex", String.Format("Invalid Row Index ({0})", rowIndex))
            End If
            If columnIndex < 0 OrElse columnIndex >= Me.mColumnCount Then
                Throw New ArgumentOutOfRangeException("columnIndex", String.Format("Invalid Column Index ({0})", columnIndex))
            End If
            Return Me.mValues(columnIndex, rowIndex)
        End Get
        Set(ByVal value As T)
            If rowIndex < 0 OrElse rowIndex >= Me.mRowCount Then
                Throw New ArgumentOutOfRangeException("rowIndex", String.Format("Invalid Row Index ({0})", rowIndex))
            End If
            If columnIndex < 0 OrElse columnIndex >= Me.mColumnCount Then
                Throw New ArgumentOutOfRangeException("columnIndex", String.Format("Invalid Column Index ({0})", columnIndex))
            End If
            Me.mValues(columnIndex, rowIndex) = value
        End Set
    End Property

    ''' <summary>
    ''' The getter converts the cell with mToString. The setter builds a new cell from the text with
    ''' mCellFactory. With the default factory, text becomes a cell only when T accepts a String;
    ''' otherwise the cell is set to the default of T.
    ''' </summary>
    Public Overridable Property Text(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As String
        Get
            Return Me.mToString(Me.Value(rowIndex, columnIndex))
        End Get
        Set(ByVal value As String)
            Me.Value(rowIndex, columnIndex) = Me.mCellFactory(value)
        End Set
    End Property

    ''' <summary>
    ''' Returns a new array with one element per row. Writing copies the given array into the
    ''' column, so it must hold at least RowCount elements.
    ''' </summary>
    Public Overridable Property Column(ByVal columnIndex As Integer) As T()
        Get
            Return Me.GetValues(Of T)(ItemTypeEnum.Column, columnIndex, Nothing)
        End Get
        Set(ByVal values() As T)
            Me.SetValues(Of T)(ItemTypeEnum.Column, columnIndex, Nothing, values)
        End Set
    End Property

    Public Overridable Property Row(ByVal rowIndex As Integer) As T()
        Get
            Return Me.GetValues(Of T)(ItemTypeEnum.Row, rowIndex, Nothing)
        End Get
        Set(ByVal values() As T)
            Me.SetValues(Of T)(ItemTypeEnum.Row, rowIndex, Nothing, values)
        End Set
    End Property

    ''' <summary>
    ''' Either throws ArgumentOutOfRangeException or returns True. It never returns False.
    ''' </summary>
    Protected Function ValidateIndices(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As Boolean
        If rowIndex < 0 OrElse rowIndex >= Me.mRowCount Then
            Throw New ArgumentOutOfRangeException("rowIndex", String.Format("Invalid Row Index ({0})", rowIndex))
        End If
        If columnIndex < 0 OrElse columnIndex >= Me.mColumnCount Then
            Throw New ArgumentOutOfRangeException("columnIndex", String.Format("Invalid Column Index ({0})", columnIndex))
        End If
        Return True
    End Function 'ValidateIndices

    ''' <summary>
    ''' Copies one row or column into a new array of V. With toValue, each cell is converted by the
    ''' delegate. Without it, cells are cast only when V can hold a T. When neither applies, the
    ''' array keeps the default of V in every slot. For example, Row(1) of a matrix with 3 rows and
    ''' 2 columns gives 2 elements. An empty dimension gives a zero-length array.
    ''' </summary>
    Public Function GetValues(Of V)(ByVal itemType As ItemTypeEnum, ByVal itemLocation As Integer, ByVal toValue As ToValueDelegate(Of V)) As V()
        Dim returnObject(-1) As V
        If itemType = ItemTypeEnum.Column Then
            If itemLocation < 0 OrElse itemLocation >= Me.mColumnCount Then
                Throw New ArgumentOutOfRangeException("columnIndex", String.Format("Invalid Column Index ({0})", itemLocation))
            End If
            If Me.mRowCount > 0 Then
                ReDim returnObject(Me.mRowCount - 1)
                Dim i As Integer
                If toValue IsNot Nothing Then
                    For i = 0 To Me.mRowCount - 1
                        returnObject(i) = toValue(Me.mValues(itemLocation, i))
                    Next i
                ElseIf GetType(V).IsAssignableFrom(GetType(T)) Then
                    For i = 0 To Me.mRowCount - 1
                        returnObject(i) = CType(CType(Me.mValues(itemLocation, i), Object), V)
                    Next i
                End If
            End If
        ElseIf itemType = ItemTypeEnum.Row Then
            If itemLocation < 0 OrElse itemLocation >= Me.mRowCount Then
                Throw New ArgumentOutOfRangeException("RowIndex", String.Format("Invalid Row Index ({0})", itemLocation))
            End If
            If Me.mColumnCount > 0 Then
                ReDim returnObject(Me.mColumnCount - 1)
                Dim j As Integer
                If toValue IsNot Nothing Then
                    For j = 0 To Me.mColumnCount - 1
                        returnObject(j) = toValue(Me.mValues(j, itemLocation))
                    Next j
                ElseIf GetType(V).IsAssignableFrom(GetType(T)) Then
                    For j = 0 To Me.mColumnCount - 1
                        returnObject(j) = CType(CType(Me.mValues(j, itemLocation), Object), V)
                    Next j
                End If
            End If
        End If
        Return returnObject
    End Function 'GetValues

    ''' <summary>
    ''' Writes one row or column from values. values must have at least as many elements as the
    ''' matrix has rows (for a column) or columns (for a row). A setValue delegate receives each
    ''' existing cell and its new value instead of replacing the cell, so it can only act on the
    ''' cell it is given. Without a delegate, the same type test as GetValues decides whether values
    ''' are cast into the cells.
    ''' </summary>
    Public Sub SetValues(Of V)(ByVal itemType As ItemTypeEnum, ByVal itemLocation As Integer, ByVal setValue As SetValueDelegate(Of V), ByVal values() As V)
        If itemType = ItemTypeEnum.Column Then
            If itemLocation < 0 OrElse itemLocation >= Me.mColumnCount Then
                Throw New ArgumentOutOfRangeException("columnIndex", String.Format("Invalid Column Index ({0})", itemLocation))
            End If
            If Me.mRowCount > 0 Then
                Dim i As Integer
                If setValue IsNot Nothing Then
                    For i = 0 To Me.mRowCount - 1
                        setValue(Me.mValues(itemLocation, i), values(i))
                    Next i
                ElseIf GetType(V).IsAssignableFrom(GetType(T)) Then
                    For i = 0 To Me.mRowCount - 1
                        Me.mValues(itemLocation, i) = CType(CType(values(i), Object), T)
                    Next i
                End If
            End If
        ElseIf itemType = ItemTypeEnum.Row Then
            If itemLocation < 0 OrElse itemLocation >= Me.mRowCount Then
                Throw New ArgumentOutOfRangeException("RowIndex", String.Format("Invalid Row Index ({0})", itemLocation))
            End If
            If Me.mColumnCount > 0 Then
                Dim j As Integer
                If setValue IsNot Nothing Then
                    For j = 0 To Me.mColumnCount - 1
                        setValue(Me.mValues(j, itemLocation), values(j))
                    Next j
                ElseIf GetType(V).IsAssignableFrom(GetType(T)) Then
                    For j = 0 To Me.mColumnCount - 1
                        Me.mValues(j, itemLocation) = CType(CType(values(j), Object), T)
                    Next j
                End If
            End If
        End If
    End Sub 'SetValues

    ''' <summary>
    ''' Returns True at the first cell that is not Nothing. It returns False when every cell is
    ''' Nothing or the dimension is empty.
    ''' </summary>
    Public Function HasValues(ByVal itemType As ItemTypeEnum, ByVal itemLocation As Integer) As Boolean
        If itemType = ItemTypeEnum.Column Then
            If itemLocation < 0 OrElse itemLocation >= Me.mColumnCount Then
                Throw New ArgumentOutOfRangeException("columnIndex", String.Format("Invalid Column Index ({0})", itemLocation))
            End If
            If Me.mRowCount > 0 Then
                Dim i As Integer
                For i = 0 To Me.mRowCount - 1
                    If Me.mValues(itemLocation, i) IsNot Nothing Then
                        Return True
                    End If
                Next i
            End If
        ElseIf itemType = ItemTypeEnum.Row Then
            If itemLocation < 0 OrElse itemLocation >= Me.mRowCount Then
                Throw New ArgumentOutOfRangeException("RowIndex", String.Format("Invalid Row Index ({0})", itemLocation))
            End If
            If Me.mColumnCount > 0 Then
                Dim j As Integer
                For j = 0 To Me.mColumnCount - 1
                    If Me.mValues(j, itemLocation) IsNot Nothing Then
                        Return True
                    End If
                Next j
            End If
        End If
        Return False
    End Function 'HasValues

    ''' <summary>
    ''' Builds a smaller array without the removed row or column and then replaces the storage. When
    ''' only one row or column was left, result is never allocated, so the storage becomes Nothing
    ''' while the other count is kept.
    ''' </summary>
    Public Sub Delete(ByVal itemType As ItemTypeEnum, ByVal itemLocation As Integer)
        Dim result(,) As T
        If itemType = ItemTypeEnum.Row Then
            If itemLocation < 0 OrElse itemLocation >= Me.mRowCount Then
                Throw New ArgumentOutOfRangeException("RowIndex", String.Format("Invalid Row Index ({0})", itemLocation))
            End If
            If Me.mRowCount > 1 AndAlso Me.mColumnCount > 0 Then
                ReDim result(Me.mColumnCount - 1, Me.mRowCount - 2)
                Dim i As Integer
                For i = 0 To Me.mRowCount - 2
                    ' Indices at or after the deleted one read from one position further on. For
                    ' example, deleting row 1 of 4 maps new rows 0, 1, 2 to old rows 0, 2, 3.
                    Dim index As Integer = i + Util.Generics.IIf(i >= itemLocation, 1, 0)
                    Dim j As Integer
                    For j = 0 To Me.mColumnCount - 1
                        result(j, i) = Me.mValues(j, index)
                    Next j
                Next i
            End If
            If Me.mRowCount > 0 Then
                Me.mRowCount -= 1
            End If
        ElseIf itemType = ItemTypeEnum.Column Then
            If itemLocation < 0 OrElse itemLocation >= Me.mColumnCount Then
                Throw New ArgumentOutOfRangeException("ColumnIndex", String.Format("Invalid Column Index ({0})", itemLocation))
            End If
            If Me.mColumnCount > 1 AndAlso Me.mRowCount > 0 Then
                ReDim result(Me.mColumnCount - 2, Me.mRowCount - 1)
                Dim j As Integer
                For j = 0 To Me.mColumnCount - 2
                    Dim index As Integer = j + Util.Generics.IIf(j >= itemLocation, 1, 0)
                    Dim i As Integer
                    For i = 0 To Me.mRowCount - 1
                        result(j, i) = Me.mValues(index, i)
                    Next i
                Next j
            End If
            If Me.mColumnCount > 0 Then
                Me.mColumnCount -= 1
            End If
        End If
        Me.mValues = result
    End Sub 'Delete

#End Region

#Region " -- Loading/Saving ---------------------------------------------------------------------"

    ''' <summary>
    ''' Rebuilds the matrix from Row children, each holding Col children. Rows and Col spans beyond
    ''' the declared Rows and Columns attributes grow the matrix as they are read. Children that are
    ''' not Row elements are read past. XML parse errors are wrapped in RethrownException.
    ''' </summary>
    Public Sub LoadData(ByVal source As XmlDatabaseElement) Implements IDbNode.LoadData
        If source Is Nothing Then
            Throw New ArgumentNullException("source")
        End If
        ' Shrinking to zero first drops all old cells. The next Resize therefore fills every cell
        ' with the initializer, and any cell not named in the XML keeps that value.
        Me.Resize(0, 0)
        Try
            Dim rowCount As Integer = source.GetAttribute("Rows", 0, 0, Integer.MaxValue)
            Dim columnCount As Integer = source.GetAttribute("Columns", 0, 0, Integer.MaxValue)
            Me.Resize(rowCount, columnCount)
            Dim rowIndex As Integer = 0
            For Each row As XmlDatabaseElement In source
                If row.Name = "Row" Then
                    If rowIndex > Me.mRowCount - 1 Then
                        Me.Resize(rowIndex + 1, Me.mColumnCount)
                    End If
                    Dim columnIndex As Integer = 0
                    For Each column As XmlDatabaseElement In row
                        column.ReadToEnd()
                        If column.Name = "Col" Then
                            ' A Span repeats one text over several adjacent cells. For example,
                            ' Span=3 at columnIndex 2 in a 4-column matrix needs columns 2 to 4,
                            ' so 2+3-1=4 exceeds 3 and the matrix grows to 5 columns.
                            Dim span As Integer = column.GetAttribute("Span", 1, 1, Integer.MaxValue)
                            If columnIndex + span - 1 > Me.mColumnCount - 1 Then
                                Me.Resize(Me.mRowCount, columnIndex + span)
                            End If
                            Dim text As String = column.Text
                            Dim i As Integer
                            For i = 0 To span - 1
                                Me.mValues(columnIndex, rowIndex) = Me.mCellFactory(text)
                                columnIndex += 1
                            Next i
                        End If
                    Next column
                    rowIndex += 1
                Else
                    row.ReadToEnd()
                End If
            Next row
        Catch ex As System.Xml.XmlException
            Throw New RethrownException(ex)
        End Try
    End Sub 'LoadData

    ''' <summary>
    ''' Writes Rows and Columns attributes, then one Row per row with run-length encoded Col
    ''' children. Adjacent cells whose text compares equal (case-sensitive) share one Col with a
    ''' Span attribute.
    ''' </summary>
    Public Sub SaveData(ByVal destination As XmlDatabaseElement, ByVal o As Object) Implements IDbNode.SaveData
        If destination Is Nothing Then
            Throw New ArgumentNullException("destination")
        End If
        destination.WriteAttribute("Rows", Me.mRowCount.ToString)
        destination.WriteAttribute("Columns", Me.mColumnCount.ToString)
        Dim rowIndex As Integer
        For rowIndex = 0 To Me.mRowCount - 1
            Dim row As XmlDatabaseElement = destination.BeginChild("Row")
            Dim span As Integer = 0
            Dim value As String = Nothing
            Dim columnIndex As Integer
            ' The loop runs one step past the last column. That extra step sees an empty value and
            ' flushes the run still pending.
            For columnIndex = 0 To Me.mColumnCount
                Dim previousValue As String = value
                If columnIndex < Me.mColumnCount Then
                    Dim cell As T = Me.mValues(columnIndex, rowIndex)
                    If cell IsNot Nothing Then
                        value = Me.mToString(cell)
                        ' Empty strings and Nothing count as the same empty value, so they merge
                        ' into one run.
                        If value IsNot Nothing AndAlso value.Length = 0 Then
                            value = Nothing
                        End If
                    Else
                        value = Nothing
                    End If
                Else
                    value = Nothing
                End If
                If columnIndex = 0 Then
                    span += 1
                ElseIf String.Compare(previousValue, value, False) = 0 Then
                    span += 1
                ElseIf columnIndex < Me.mColumnCount OrElse previousValue IsNot Nothing Then
                    Dim column As XmlDatabaseElement = row.BeginChild("Col")
                    If span > 1 Then
                        column.WriteAttribute("Span", span.ToString)
                        span = 1
                    End If
                    column.WriteText(previousValue)
                    column.Close()
                End If
            Next columnIndex
            row.Close()
        Next rowIndex
    End Sub 'SaveData

#End Region

#Region " -- Protected --------------------------------------------------------------------------"

    ''' <summary>
    ''' If both new counts are zero or less, the storage is dropped. If the old matrix was empty,
    ''' storage is only allocated when both new counts are positive. If only the row count changes,
    ''' ReDim Preserve resizes the last dimension in place. Otherwise the overlapping cells are
    ''' copied into a new array. Counts are updated afterwards, and cells beyond the old counts are
    ''' initialized when either dimension grew.
    ''' </summary>
    Private Sub Resize(ByVal rowCount As Integer, ByVal columnCount As Integer)
        If columnCount <= 0 AndAlso rowCount <= 0 Then
            Me.mValues = Nothing
        ElseIf Me.mColumnCount <= 0 AndAlso Me.mRowCount <= 0 Then
            If rowCount > 0 AndAlso columnCount > 0 Then
                ReDim Me.mValues(columnCount - 1, rowCount - 1)
            End If
        ElseIf columnCount = Me.mColumnCount Then
            ' For example, 2 rows by 2 columns resized to 3 rows keeps the same columns. The array
            ' becomes (1, 2), and InitializeCells then fills row 2.
            ReDim Preserve Me.mValues(Me.mColumnCount - 1, rowCount - 1)
        Else
            Dim values(columnCount - 1, rowCount - 1) As T
            Dim i As Integer
            For i = 0 To rowCount - 1
                If i < Me.mRowCount Then
                    Dim j As Integer
                    For j = 0 To columnCount - 1
                        If j < Me.mColumnCount Then
                            values(j, i) = Me.mValues(j, i)
                        End If
                    Next j
                End If
            Next i
            Me.mValues = values
        End If

        Dim oldColumnCount As Integer = Me.mColumnCount
        Dim oldRowCount As Integer = Me.mRowCount

        Me.mColumnCount = columnCount
        Me.mRowCount = rowCount

        If rowCount > oldRowCount OrElse columnCount > oldColumnCount Then
            Me.InitializeCells(oldRowCount, rowCount, oldColumnCount, columnCount)
        End If
    End Sub 'Resize

    ''' <summary>
    ''' Sets every cell whose row or column index lies beyond the old counts to the initializer.
    ''' Cells that were already inside the old bounds are left alone. Derived classes can override
    ''' this to fill new cells differently.
    ''' </summary>
    Protected Overridable Sub InitializeCells(ByVal oldRowCount As Integer, ByVal newRowCount As Integer, ByVal oldColumnCount As Integer, ByVal newColumnCount As Integer)
        Dim i As Integer
        Dim j As Integer
        For i = 0 To newRowCount - 1
            For j = 0 To newColumnCount - 1
                If i >= oldRowCount OrElse j >= oldColumnCount Then
                    Me.mValues(j, i) = Me.mInitializer
                End If
            Next j
        Next i
    End Sub 'InitializeCells

#End Region

#End Region

#Region " -- Nested Objects ---------------------------------------------------------------------"

    ''' <summary>
    ''' A Nothing cell maps to Nothing, which SaveData treats as an empty value.
    ''' </summary>
    Protected Overridable Function GetCellString(ByVal cell As T) As String
        If cell IsNot Nothing Then
            Return cell.ToString
        End If
        Return Nothing
    End Function 'GetCellString

    ''' <summary>
    ''' Returns the text itself only when T is a type that a String is (such as String or Object).
    ''' Otherwise, and for Nothing text, it returns the default of T.
    ''' </summary>
    Protected Overridable Function CellFactory(ByVal value As String) As T
        If TypeOf CType(value, Object) Is T Then
            Return CType(CType(value, Object), T)
        End If
        Return Nothing
    End Function 'CellFactory


    ''' <summary>
    ''' Selects whether an index given to GetValues, SetValues, HasValues or Delete refers to a row
    ''' or a column.
    ''' </summary>
    Public Enum ItemTypeEnum
        Row = 1
        Column = 2
    End Enum 'ItemTypeEnum

    ''' <summary>
    ''' Used both as the cell-to-text conversion and as the optional per-cell converter in
    ''' GetValues.
    ''' </summary>
    Public Delegate Function ToValueDelegate(Of V)(ByVal cell As T) As V
    Public Delegate Sub SetValueDelegate(Of V)(ByVal cell As T, ByVal value As V)
    Public Delegate Function CellFactoryDelegate(ByVal value As String) As T

#End Region

End Class 'Matrix(Of T)
