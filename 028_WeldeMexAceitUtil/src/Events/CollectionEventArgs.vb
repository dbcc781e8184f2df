' Event arguments listing the items added to or removed from a collection. Each constructor turns
' Nothing into an empty array, and Items hands out a fresh copy.
Imports System.Collections.Generic

Namespace Events
    Public Class CollectionEventArgs
        Inherits System.EventArgs

        Private mItems As ICollection

        Public Sub New(ByVal ParamArray items() As Object)
            If items IsNot Nothing Then
                ' The array itself is kept, not copied, so later changes to it show up in Items.
                mItems = CType(items, ICollection)
            Else
                mItems = New Object() {}
            End If
        End Sub

        ''' <summary>
        ''' The caller's collection is kept by reference and is copied only when Items is read.
        ''' </summary>
        Public Sub New(ByVal items As ICollection)
            If items IsNot Nothing Then
                mItems = items
            Else
                mItems = New Object() {}
            End If
        End Sub

        ''' <summary>
        ''' The sequence is read once, at construction, into an ArrayList, so a one-pass or lazily
        ''' produced sequence is captured at that moment.
        ''' </summary>
        Public Sub New(ByVal items As IEnumerable)
            If items IsNot Nothing Then
                Dim arrayListItems As New ArrayList
                mItems = arrayListItems

                Dim item As Object
                For Each item In items
                    arrayListItems.Add(item)
                Next
            Else
                mItems = New Object() {}
            End If
        End Sub

        Public ReadOnly Property Items() As ICollection
            Get
                ' A new ArrayList per call lets AggregatesTracker and other readers walk or change
                ' the result without touching the stored items.
                Return New ArrayList(mItems)
            End Get
        End Property
    End Class
End Namespace
