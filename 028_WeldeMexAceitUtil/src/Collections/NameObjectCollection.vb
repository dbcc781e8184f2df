' Makes the protected storage of NameObjectCollectionBase public as a name-to-object collection
' that keeps insertion order and allows repeated names. Values are reached by position or by name.
' Find returns the first position whose value matches by reference, by IComparable or by an
' IComparer, or -1 when none does.
Imports System.Collections.Specialized

Namespace Collections

    Public Class NameObjectCollection
        Inherits NameObjectCollectionBase

        ''' <summary>
        ''' The default property yields the key at a position, not the value, so coll(0) is a name;
        ''' values come from Item or Get.
        ''' </summary>
        Default Public ReadOnly Property Key(ByVal index As Integer) As String
            Get
                Return MyBase.BaseGetKey(index)
            End Get
        End Property

        Public Overloads Property Item(ByVal index As Integer) As Object
            Get
                Return MyBase.BaseGet(index)
            End Get
            Set(ByVal value As Object)
                MyBase.BaseSet(index, value)
            End Set
        End Property

        ''' <summary>
        ''' By name, the getter returns the first entry with that name or Nothing, and the setter
        ''' overwrites that first entry or adds a new one when the name is absent.
        ''' </summary>
        Public Overloads Property Item(ByVal name As String) As Object
            Get
                Return MyBase.BaseGet(name)
            End Get
            Set(ByVal value As Object)
                BaseSet(name, value)
            End Set
        End Property

        Public Overloads Function Find(ByVal value As Object) As Integer
            For i As Integer = 0 To Count - 1
                If value Is BaseGet(i) Then Return i
            Next
            Return -1
        End Function

        ''' <summary>
        ''' Any argument whose type implements IComparable, such as a String, binds to this overload
        ''' instead of the reference match; value must not be Nothing, since CompareTo is called on
        ''' it.
        ''' </summary>
        Public Overloads Function Find(ByVal value As IComparable) As Integer
            For i As Integer = 0 To Count - 1
                If (value.CompareTo(BaseGet(i)) = 0) Then Return i
            Next
            Return -1
        End Function

        Public Overloads Function Find(ByVal value As Object, ByVal comparer As IComparer) As Integer
            For i As Integer = 0 To Count - 1

                If comparer.Compare(value, BaseGet(i)) = 0 Then Return i
            Next
            Return -1
        End Function

        Public Function IndexOf(ByVal name As String) As Integer
            Return Strings.FindCaseInsensitive(MyBase.BaseGetAllKeys(), name)
        End Function

        Public Function [Get](ByVal name As String) As Object
            Return MyBase.BaseGet(name)
        End Function

        Public Function [Get](ByVal index As Integer) As Object
            Return MyBase.BaseGet(index)
        End Function

        Public Sub Add(ByVal name As String, ByVal value As Object)
            MyBase.BaseAdd(name, value)
        End Sub

        Public Sub Remove(ByVal name As String)
            ' BaseRemove drops every entry stored under the name, not only the first.
            MyBase.BaseRemove(name)
        End Sub

        Public Sub RemoveAt(ByVal index As Integer)
            MyBase.BaseRemoveAt(index)
        End Sub

        Public Sub Clear()
            MyBase.BaseClear()
        End Sub

        Public Function GetAllValues() As Object()
            Return MyBase.BaseGetAllValues()
        End Function

        Public Function GetAllKeys() As String()
            Return MyBase.BaseGetAllKeys()
        End Function

    End Class

End Namespace
