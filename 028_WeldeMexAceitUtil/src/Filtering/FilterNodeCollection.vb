' Typed collection of filter nodes that exposes the generic base collection through
' IFilterNodeCollection. Each member only forwards to the matching member of GenericCollection, so
' ordering, bounds checks and duplicate handling are whatever that base class does. The overrides
' bind the base members to the interface so callers using the interface reach the same storage.
Option Compare Text

Imports System.Runtime.InteropServices

Namespace Filtering
''' <summary>
''' Represents a collection of filter nodes
''' </summary>
<ComVisible(True)> _
<Guid("688B0ED9-3FEC-41B7-A0FB-73233E03F8FA")> _
Public Class FilterNodeCollection
    Inherits Collections.GenericCollection(Of FilterNodeBase)
    Implements IFilterNodeCollection

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Passes the sequence straight to the base constructor, so any check on element types is left
    ''' to the base class.
    ''' </summary>
    Public Sub New(ByVal items As System.Collections.IEnumerable)
        MyBase.New(items)
    End Sub

    Public Overloads Overrides ReadOnly Property Item(ByVal index As Integer) As FilterNodeBase Implements IFilterNodeCollection.Item
        Get
            Return MyBase.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other members this is not mapped to the interface; it only re-exposes the base
    ''' count.
    ''' </summary>
    Public Overloads Overrides ReadOnly Property Count() As Integer
        Get
            Return MyBase.Count()
        End Get
    End Property

    Public Overloads Function Add(ByVal node As FilterNodeBase) As Integer Implements IFilterNodeCollection.Add
        Return MyBase.Add(node)
    End Function

    ''' <summary>
    ''' Takes an untyped sequence, so any element type check happens in the base AddRange.
    ''' </summary>
    Public Overloads Overrides Sub AddRange(ByVal items As IEnumerable) Implements IFilterNodeCollection.AddRange
        MyBase.AddRange(items)
    End Sub

    Public Overloads Overrides Function Insert(ByVal index As Integer, ByVal node As FilterNodeBase) As Boolean Implements IFilterNodeCollection.Insert
        Return MyBase.Insert(index, node)
    End Function

    Public Overloads Overrides Sub Move(ByVal index As Integer, ByVal node As FilterNodeBase) Implements IFilterNodeCollection.Move
        MyBase.Move(index, node)
    End Sub

    Public Overloads Overrides Function Remove(ByVal node As FilterNodeBase) As Integer Implements IFilterNodeCollection.Remove
        Return MyBase.Remove(node)
    End Function

    Public Overloads Overrides Function RemoveAt(ByVal index As Integer) As FilterNodeBase Implements IFilterNodeCollection.RemoveAt
        Return MyBase.RemoveAt(index)
    End Function

    Public Overloads Overrides Sub Clear() Implements IFilterNodeCollection.Clear
        MyBase.Clear()
    End Sub

    Public Overloads Function IndexOf(ByVal node As FilterNodeBase) As Integer Implements IFilterNodeCollection.IndexOf
        Return MyBase.IndexOf(node)
    End Function
End Class
End Namespace
