' A pre-order enumerator over a forest of IHierarchicalObject nodes that works only through the
' interfaces (Children, Siblings, Parent) rather than stored indexes. MoveNext starts at the first
' item of the root collection and then keeps taking the pre-order successor, never climbing above
' the root collection. The object is its own enumerable, so every For Each over it shares and
' continues one position until Reset is called. The constructor accepts only PreOrder and throws
' for any other pattern.
Option Compare Text

Imports SysColl = System.Collections

Namespace Collections
   Public Class HierarchicalTraverser
      Implements SysColl.IEnumerator
      Implements SysColl.IEnumerable

      Private mRoot As IHierarchicalCollection
      Private mCurrentObject As IHierarchicalObject
      ''' <summary>
      ''' Tells "not started" apart from "finished", since both leave mCurrentObject Nothing.
      ''' </summary>
      Private mIsBeforeFirst As Boolean = True
      Private mPattern As HierarchicalPatternEnum

      Public Sub New(ByVal root As IHierarchicalCollection)
         Me.New(root, HierarchicalPatternEnum.PreOrder)
      End Sub
      Public Sub New(ByVal root As IHierarchicalCollection, ByVal pattern As HierarchicalPatternEnum)
         If root Is Nothing Then Throw New ArgumentNullException("root")
         If pattern = HierarchicalPatternEnum.InOrder Then
            Throw New NotSupportedException("In-order traversals can only be used with binary trees")
         ElseIf pattern = HierarchicalPatternEnum.PostOrder Then
            Throw New NotImplementedException("Post-order traversal is not implemented")
         ElseIf pattern = HierarchicalPatternEnum.DepthOrder Then
            Throw New NotImplementedException("Depth-order traversal is not implemented")
         ElseIf pattern <> HierarchicalPatternEnum.PreOrder Then
            Throw New ArgumentException("Invalid traversal pattern")
         End If
         mRoot = root
         mPattern = pattern
      End Sub

#Region " System.Collections.IEnumerator implementation "
      ''' <summary>
      ''' Throws before the first MoveNext and after the walk has ended.
      ''' </summary>
      Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
         Get
            If mCurrentObject Is Nothing Then
               Throw New InvalidOperationException
            Else
               Return mCurrentObject
            End If
         End Get
      End Property
      ''' <summary>
      ''' Once the walk ends, mIsBeforeFirst is False and mCurrentObject is Nothing, so further
      ''' calls keep returning False; an empty root gives False on the first call.
      ''' </summary>
      Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
         If mCurrentObject IsNot Nothing Then
            mCurrentObject = GetNextObject(mCurrentObject, mRoot)
         ElseIf mIsBeforeFirst AndAlso (mRoot IsNot Nothing) AndAlso (mRoot.Count > 0) Then
            mCurrentObject = mRoot.Item(0)
         End If
         mIsBeforeFirst = False
         Return mCurrentObject IsNot Nothing
      End Function
      Public Sub Reset() Implements System.Collections.IEnumerator.Reset
         mCurrentObject = Nothing
         mIsBeforeFirst = True
      End Sub
#End Region

#Region " System.Collections.IEnumerable implementation "
      ''' <summary>
      ''' Returns this instance without resetting it.
      ''' </summary>
      Private Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
         Return Me
      End Function
#End Region

      Private Function GetNextObject(ByVal o As IHierarchicalObject) As IHierarchicalObject
         Return GetNextObject(o, Nothing)
      End Function
      ''' <summary>
      ''' Uses the same successor rule as HierarchicalObjectBase.GetNextObject, but finds the node's
      ''' position with Siblings.IndexOf, which is a search on each step. Reaching a node whose
      ''' Siblings is the root collection ends the climb, so the walk returns Nothing instead of
      ''' leaving the root.
      ''' </summary>
      Private Function GetNextObject(ByVal o As IHierarchicalObject, ByVal root As IHierarchicalCollection) As IHierarchicalObject
         If o IsNot Nothing Then
            If o.Children.Count > 0 Then
               Return o.Children.Item(0)
            End If
testSibling:
            Dim s As IHierarchicalObject = Nothing
            If o.Siblings IsNot Nothing Then s = Me.GetSibling(o, o.Siblings.IndexOf(o) + 1)
            If s IsNot Nothing Then Return s
testParent:
            If (root Is Nothing) OrElse (o.Siblings IsNot root) Then
               o = o.Parent
            Else : o = Nothing
            End If

            If o IsNot Nothing Then GoTo testSibling
         End If

      End Function
      Public Function GetPreviousObject(ByVal o As IHierarchicalObject) As IHierarchicalObject
         Return GetPreviousObject(o, Nothing)
      End Function
      ''' <summary>
      ''' Predecessor: the parent for a first child, otherwise the deepest last descendant of the
      ''' previous sibling. o.Siblings must not be Nothing, and an index of -1 (not found) gives
      ''' Nothing.
      ''' </summary>
      Public Function GetPreviousObject(ByVal o As IHierarchicalObject, ByVal root As IHierarchicalCollection) As IHierarchicalObject
         If o IsNot Nothing Then
            Dim index As Integer = o.Siblings.IndexOf(o)
            If index = 0 Then
               If (root Is Nothing) OrElse (o.Siblings IsNot root) Then
                  Return o.Parent
               Else : Return Nothing
               End If
            ElseIf index > 0 Then
               o = Me.GetSibling(o, index - 1)
               While (o IsNot Nothing) AndAlso (o.Children.Count > 0)
                  o = o.Children.Item(o.Children.Count - 1)
               End While
               Return o
            End If
         End If
      End Function

      ''' <summary>
      ''' Returns Nothing when index is past either end of o's sibling collection.
      ''' </summary>
      Private Function GetSibling(ByVal o As IHierarchicalObject, ByVal index As Integer) As IHierarchicalObject
         Dim col As IHierarchicalCollection = o.Siblings
         If (0 <= index) AndAlso (index < col.Count) Then
            Return col.Item(index)
         End If
      End Function
   End Class
End Namespace
