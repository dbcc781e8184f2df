Option Compare Text
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System

Namespace Forms
''' <summary>
''' Sorts ListViewItems by the text of one column. Items whose ImageIndex is a key in
''' ImageIndicieZOrder always come before all other items, whatever Order is.
''' </summary>
Public Class ListViewComparer
    Implements IComparer

    'Return the strings as case independent
    Private mObjectCompare As CaseInsensitiveComparer

    'The index of the column to be sorted
    Private mColumn As Integer

    'The sort order of the column (ascending or descending).
    Private mOrder As SortOrder

    'Sort blank strings at the bottom of the list
    Private mBlankLast As Boolean

    'These are indicies of the images to sort to the top (ordered by the dictionary value provided). If not in this list, skip first.
    Private mTopImageIndicies As Dictionary(Of Integer, Integer)


    'These IComparers should be used for the specified columns.
    Private mSpecialColumnComparers As Dictionary(Of Integer, IComparer)

    Public Sub New()

        Me.mObjectCompare = New CaseInsensitiveComparer

        'Initialize the column to '0'.
        Me.mColumn = 0
        Me.mOrder = SortOrder.None
        Me.mBlankLast = False
        Me.mTopImageIndicies = New Dictionary(Of Integer, Integer)
        Me.mSpecialColumnComparers = New Dictionary(Of Integer, IComparer)

    End Sub

    Public ReadOnly Property SpecialColumnComparers As Dictionary(Of Integer, IComparer)
        Get
            Return mSpecialColumnComparers
        End Get
    End Property

    Public ReadOnly Property ImageIndicieZOrder As Dictionary(Of Integer, Integer)
        Get
            Return mTopImageIndicies
        End Get
    End Property

    Public Property Column() As Integer
        Get
            Return Me.mColumn
        End Get
        Set(ByVal Value As Integer)
            Me.mColumn = Value
        End Set
    End Property

    Public Property Order() As SortOrder
        Get
            Return Me.mOrder
        End Get
        Set(ByVal Value As SortOrder)
            Me.mOrder = Value
        End Set
    End Property

    Public Property BlankLast As Boolean
        Set(value As Boolean)
            mBlankLast = value
        End Set
        Get
            Return mBlankLast
        End Get
    End Property

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare

        ' With no sort order every pair counts as equal, so SpecialColumnComparers and BlankLast
        ' are never consulted.
        If Order = SortOrder.None Then
            Return 0
        End If

        Dim xItem As ListViewItem = CType(x, ListViewItem)
        Dim yItem As ListViewItem = CType(y, ListViewItem)

        'First we want to check the z order.
        Dim x_IsDisplayedFirst = Me.mTopImageIndicies.ContainsKey(xItem.ImageIndex)
        Dim y_IsDisplayedFirst = Me.mTopImageIndicies.ContainsKey(yItem.ImageIndex)

        ' These returns come before the Ascending/Descending step, so pinned items stay on top in
        ' both directions.
        If x_IsDisplayedFirst AndAlso Not y_IsDisplayedFirst Then Return -1
        If Not x_IsDisplayedFirst AndAlso y_IsDisplayedFirst Then Return +1

        'Next we order among the superceding image indicies.
        If x_IsDisplayedFirst AndAlso y_IsDisplayedFirst Then

            Dim x_serial_index = Me.mTopImageIndicies(xItem.ImageIndex)
            Dim y_serial_index = Me.mTopImageIndicies(yItem.ImageIndex)

            ' A higher dictionary value sorts first. For example, x mapped to 2 and y mapped to 5
            ' gives 5 - 2 = 3, so the result is +1 and y comes before x.
            Dim z_order_difference = y_serial_index - x_serial_index

            If z_order_difference <> 0 Then
                Return System.Math.Sign(z_order_difference)
            End If

        End If

        Dim s As String
        Dim t As String

        ' An item with no subitem at Column sorts before an item that has one, and two such items
        ' are equal. This result skips the Order step.
        Try
            s = xItem.SubItems(Me.Column).Text
        Catch
            Try
                t = yItem.SubItems(Me.Column).Text
            Catch
                Return 0
            End Try
            Return -1
        End Try
        Try
            t = yItem.SubItems(Me.Column).Text
        Catch
            Return 1
        End Try

        Dim s_IsBlank As Boolean = (Len(Trim(s)) < 1)
        Dim t_IsBlank As Boolean = (Len(Trim(t)) < 1)

        Dim containsBlank As Boolean = s_IsBlank Or t_IsBlank

        Dim compareResult As Integer = 0
        ' A column comparer receives the two subitem strings, not the ListViewItems.
        If Me.SpecialColumnComparers.ContainsKey(Column) Then
            compareResult = Me.SpecialColumnComparers(Column).Compare(s, t)
        Else
            compareResult = mObjectCompare.Compare(s, t)
        End If

        'Special case, reverse the sorted found value (not the user order hint)
        If containsBlank AndAlso Me.BlankLast Then compareResult = -compareResult

        If Me.Order = SortOrder.Ascending Then
            Return compareResult
        ElseIf Me.Order = SortOrder.Descending Then
            Return (-compareResult)
        Else
            Return 0
        End If

    End Function

End Class
End Namespace
