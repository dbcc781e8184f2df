' A keyed collection of tree nodes that makes the protected add, remove and clear operations
' public and serves as the IHierarchicalCollection that nodes use for their children. Descendent
' searches the whole subtree below the collection, not just its direct members.
Option Compare Text


Namespace Collections
   Public Class HierarchicalCollection(Of T As HierarchicalObjectBase)
      Inherits IndexedReadOnlyCollection(Of T)
      Implements IHierarchicalCollection

      Private ReadOnly Property HierarchicalItem(ByVal Index As Integer) As IHierarchicalObject Implements IHierarchicalCollection.Item
         Get
            Return Me.Item(Index)
         End Get
      End Property
      Public Overloads Function Add(ByVal item As T) As Integer
         Return MyBase._Add(item)
      End Function
      Public Overloads Sub RemoveAt(ByVal index As Integer)
         MyBase._RemoveAt(index)
      End Sub
      Public Overloads Function Remove(ByVal key As String) As Integer
         Return MyBase._Remove(key)
      End Function
      Public Overloads Sub Clear()
         MyBase._Clear()
      End Sub
      ''' <summary>
      ''' Items that are not T cannot be members, so -1 is returned without a search.
      ''' </summary>
      Public Overloads Function IndexOf(ByVal Item As IHierarchicalObject) As Integer Implements IHierarchicalCollection.IndexOf
         If TypeOf Item Is T Then
            Return MyBase.IndexOf(DirectCast(Item, T))
         Else
            Return -1
         End If
      End Function

      ''' <summary>
      ''' Returns the first match in depth-first pre-order, or Nothing when none matches or the
      ''' match is not a T.
      ''' </summary>
      Public Function Descendent(ByVal key As String) As T
         Dim o As IHierarchicalObject = FindDescendent(Me, key)
         If TypeOf o Is T Then
            Return DirectCast(o, T)
         Else
            Return Nothing
         End If
      End Function
      ''' <summary>
      ''' Option Compare Text makes the key test case-insensitive. Reading Children can load them
      ''' through a node's factory, so a search may expand the tree. Objects that are not
      ''' HierarchicalObjectBase are skipped together with their subtrees, and finishing the loop
      ''' returns Nothing.
      ''' </summary>
      Private Function FindDescendent(ByVal collection As IHierarchicalCollection, ByVal key As String) As IHierarchicalObject
         For Each o As IHierarchicalObject In collection
            If TypeOf o Is HierarchicalObjectBase Then
               Dim hob As HierarchicalObjectBase = DirectCast(o, HierarchicalObjectBase)
               If hob.Key = key Then Return hob
               Dim so As IHierarchicalObject = FindDescendent(o.Children, key)
               If so IsNot Nothing Then Return so
            End If
         Next
      End Function
   End Class
End Namespace
