' Attaches behaviour to a DataGridView: for editable grids a Ctrl+V handler pastes tab-separated
' clipboard text into the cells from the current cell onward, and when a header delegate is given
' each row header is painted with the string it returns. AddRow creates rows carrying a tag
' object. The grid and delegate are kept in fields that the event handlers read.
Option Compare Text

Imports System.Drawing
Imports System.Windows.Forms
Imports WeldeMex.Aceit.Util.Exceptions
Imports System.Collections.Generic

Namespace Forms
<Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1053:StaticHolderTypesShouldNotHaveDefaultConstructors")> _
Public Class DataGridHelper

    ''' <summary>
    ''' Supplies the text painted in a row's header; it runs on every post-paint of every row.
    ''' </summary>
    Public Delegate Function RowHeaderFunction(ByVal row As DataGridViewRow) As String

    Public Sub New(ByVal dataGrid As DataGridView)
        Me.New(dataGrid, Nothing)
    End Sub

    Public Sub New(ByVal dataGrid As DataGridView, ByVal getRowHeader As RowHeaderFunction)
        Me.mDataGrid = dataGrid
        Me.mGetRowHeader = getRowHeader

        ' ReadOnly is read only once here, so a grid made editable later gets no paste handler.
        If (Me.mDataGrid.ReadOnly = False) Then
            AddHandler Me.mDataGrid.KeyDown, AddressOf OnKeyDown
        End If

        If (Me.mGetRowHeader IsNot Nothing) Then
            AddHandler Me.mDataGrid.RowPostPaint, AddressOf Me.OnRowPostPaint
        End If
    End Sub

#Region " Public Methods "

    Public Function AddRow(ByVal tag As Object) As DataGridViewRow
        Dim index As Integer = mDataGrid.Rows.Add()
        Dim row As DataGridViewRow = mDataGrid.Rows.Item(index)

        row.Tag = tag

        Return row
    End Function

#End Region

#Region " Private Methods "

    Private Sub OnRowPostPaint(ByVal sender As Object, ByVal e As DataGridViewRowPostPaintEventArgs)
        Try
            ' Text is drawn bold at 10 and 4 pixels from the row's top-left corner; any exception,
            ' including one from the delegate, is swallowed so painting carries on.
            Using font As New System.Drawing.Font(e.InheritedRowStyle.Font, FontStyle.Bold), brush As New System.Drawing.SolidBrush(mDataGrid.RowHeadersDefaultCellStyle.ForeColor)
                e.Graphics.DrawString(mGetRowHeader(mDataGrid.Rows(e.RowIndex)), font, brush, e.RowBounds.Location.X + 10, e.RowBounds.Location.Y + 4)
            End Using
        Catch ex As System.Exception
        End Try
    End Sub

    Private Sub OnKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        Try
            ' Check for paste operation.
            If (e.Control = True AndAlso e.KeyCode = Keys.V AndAlso Clipboard.ContainsText() = True) Then
                Dim dataArray As List(Of String())
                dataArray = GetClipboardText()

                Dim rowIndex As Integer = mDataGrid.CurrentCell.RowIndex
                Dim columnIndex As Integer = mDataGrid.CurrentCell.ColumnIndex

                ' Make sure we have the rows for all the clipboard data.
                If (rowIndex + dataArray.Count - 1 >= mDataGrid.RowCount) Then
                    ' Example: current row 8, three clipboard lines, 10 rows: 8 + 3 - 1 = 10 is
                    ' not below 10, so the paste is refused before any cell changes.
                    Throw New UserException("There is too much data to paste", ErrorSeverityEnum.Information)
                End If

                For Each dataArrayRow In dataArray
                    For i As Integer = 0 To dataArrayRow.Length - 1
                        ' Fields past the last column are dropped silently rather than refusing
                        ' the paste.
                        If (columnIndex + i < mDataGrid.ColumnCount) Then
                            mDataGrid.Rows(rowIndex).Cells(columnIndex + i).Value = dataArrayRow(i)
                        End If
                    Next

                    rowIndex += 1
                Next

                ' Marks the key handled only after a successful paste.
                e.Handled = True
            End If
        Catch ex As System.Exception
            ' Errors, including the too-much-data refusal or a grid with no current cell, are
            ' shown to the user here.
            Exceptions.Exception.Display(ex)
        End Try
    End Sub

    Private Function GetClipboardText() As List(Of String())
        Dim dataArray As New List(Of String())
        Dim dataText As String = Clipboard.GetText()

        Using reader As New System.IO.StringReader(dataText)
            Using parser As New FileIO.TextFieldParser(reader)
                ' Each clipboard line becomes one string array split on tabs, and lines may have
                ' different field counts.
                parser.Delimiters = New String() {vbTab}

                ' Populate the data array with all the data in the data text.
                While (parser.EndOfData = False)
                    dataArray.Add(parser.ReadFields())
                End While
            End Using
        End Using

        Return dataArray
    End Function

#End Region

#Region " Private Members "

    Private mDataGrid As DataGridView
    Private mGetRowHeader As RowHeaderFunction

#End Region

End Class
End Namespace
