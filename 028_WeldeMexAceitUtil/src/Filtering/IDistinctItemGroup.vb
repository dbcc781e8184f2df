' A COM-visible dual collection that pairs its items with a DistinctValue and an
' IItemValueProvider, and offers list-style add, insert, remove, clear and index search.
Imports System.Runtime.InteropServices

Namespace Filtering
  <ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("D28F7B46-999A-4402-B8C0-2318602AE52B")> Public Interface IDistinctItemGroup
    Inherits ICollection

    ReadOnly Property Item(ByVal Index As Integer) As Object

    Property DistinctValue() As Object

    Property DistinctValueProvider() As IItemValueProvider

    Sub Add(ByVal Item As Object)

    Sub AddRange(ByVal Items As ICollection)

    Sub Insert(ByVal Index As Integer, ByVal Item As Object)

    Sub Remove(ByVal Item As Object)

    Sub RemoveAt(ByVal Index As Integer)

    Sub Clear()

    Function IndexOf(ByVal Item As Object) As Integer

    ''' <summary>
    ''' Searches only Count items starting at Index; as with any binary search, that range must
    ''' already be sorted by the same Comparer.
    ''' </summary>
    Function BinarySearch(ByVal Index As Integer, ByVal Count As Integer, ByVal Value As Object, ByVal Comparer As IComparer) As Integer

  End Interface
End Namespace
