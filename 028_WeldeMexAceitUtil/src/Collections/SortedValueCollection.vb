' Makes the protected add, remove and clear routines of GenericReadOnlyCollection(Of T) public and
' hands an optional IComparer to the base constructor.
Imports System
Imports System.Collections.Generic

Namespace Collections
	''' <summary>
	''' SortedValueCollection.
	''' </summary>
	Public Class SortedValueCollection(Of T)
        Inherits GenericReadOnlyCollection(Of T)

        Public Sub New()
            ' The CType picks the IComparer constructor; a bare Nothing would also match the
            ' ICollection one and be ambiguous.
            Me.New(CType(Nothing, IComparer))
        End Sub

        Public Sub New(ByVal comparer As IComparer)
            MyBase.new(comparer)
        End Sub

        Public Sub New(ByVal collection As ICollection)
            Me.New()
            ' Chaining first hands the comparer to the base before any item is added.
            _AddRange(collection)
        End Sub

        Public Sub New(ByVal comparer As IComparer, ByVal collection As ICollection)
            Me.New(comparer)
            _AddRange(collection)
        End Sub

        Public Function Add(ByVal value As T) As Integer
            Return _Add(value)
        End Function

        Public Function RemoveAt(ByVal index As Integer) As T
            Return _RemoveAt(index)
        End Function

        Public Function Remove(ByVal value As T) As Integer
            Return _Remove(value)
        End Function

        Public Sub Clear()
            _Clear()
        End Sub

    End Class

End Namespace
