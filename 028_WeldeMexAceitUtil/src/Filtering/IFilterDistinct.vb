' A COM-visible dual contract that holds an IItemValueProvider and a FilterNodeBase item filter.
' GetValues takes a collection and GetGroups takes any enumerable, each with a caller-supplied
' comparer.
Imports System.Collections
Imports System.Runtime.InteropServices

Namespace Filtering
  <Guid("6793F591-4691-46CF-B948-F585B946826A"), InterfaceType(ComInterfaceType.InterfaceIsDual), ComVisible(True)> Public Interface IFilterDistinct

    Property DistinctValueProvider() As IItemValueProvider

    Property ItemFilter() As FilterNodeBase

    Function GetValues(ByVal Items As ICollection, ByVal ValueComparer As IComparer) As ICollection

    Function GetGroups(ByVal Items As IEnumerable, ByVal ValueComparer As IComparer) As ICollection

  End Interface
End Namespace
