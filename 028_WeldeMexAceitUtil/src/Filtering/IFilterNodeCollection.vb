' A COM-visible dual list of FilterNodeBase nodes. Unlike IList, Add returns an index, Insert
' returns a Boolean, Remove returns an Integer and RemoveAt returns a FilterNodeBase, so callers
' can check outcomes; Move places a node at an index.
Imports System.Runtime.InteropServices

Namespace Filtering
  <ComVisible(True), InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("0E600B8E-B365-4B64-A079-F9F694A09091")> Public Interface IFilterNodeCollection
    Inherits ICollection

    Default ReadOnly Property Item(ByVal Index As Integer) As FilterNodeBase

    Function Add(ByVal Node As FilterNodeBase) As Integer

    Sub AddRange(ByVal Items As IEnumerable)

    Function Insert(ByVal Index As Integer, ByVal Node As FilterNodeBase) As Boolean

    Sub Move(ByVal Index As Integer, ByVal Node As FilterNodeBase)

    Function Remove(ByVal Node As FilterNodeBase) As Integer

    Function RemoveAt(ByVal Index As Integer) As FilterNodeBase

    Sub Clear()

    Function IndexOf(ByVal Node As FilterNodeBase) As Integer

  End Interface
End Namespace
