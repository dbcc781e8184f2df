' A tree node whose parent and children are loaded lazily from an optional factory on first access
' and then stay fixed, plus static helpers that step through the tree in pre-order. The node's
' position comes from the indexed base: Index and Collection identify the collection holding it,
' and that collection serves as its Siblings. GetNextObject and GetPreviousObject step forward and
' back, optionally refusing to climb out of a given root collection. Parent and Children can each
' be assigned once, and only before they are first read.
Option Compare Text

Imports SysColl = System.Collections

Namespace Collections
   Public MustInherit Class HierarchicalObjectBase
      Inherits IndexedObjectBase
      Implements IHierarchicalObject

      Public Shared Function GetNextObject(ByVal o As HierarchicalObjectBase) As HierarchicalObjectBase
         Return GetNextObject(o, Nothing)
      End Function
      ''' <summary>
      ''' Pre-order successor: the first child if there is one, else the next sibling, else the next
      ''' sibling of the nearest ancestor that has one; Nothing at the end. For root [A(B, C), D], C
      ''' has no child or later sibling and is not in root, so the walk climbs to A and returns its
      ''' next sibling D. Climbing stops once a node sits directly in root, so the walk stays inside
      ''' it.
      ''' </summary>
      Public Shared Function GetNextObject(ByVal o As HierarchicalObjectBase, ByVal root As IHierarchicalCollection) As HierarchicalObjectBase
         If o IsNot Nothing Then
            ' Reading Children may invoke the factory, so stepping through the tree expands it.
            If o.Children.Count > 0 Then
               Dim r As IHierarchicalObject = o.Children.Item(0)
               If TypeOf r Is HierarchicalObjectBase Then Return DirectCast(r, HierarchicalObjectBase)
            End If
testSibling:
            Dim s As HierarchicalObjectBase = o.GetSibling(o.Index + 1)
            If s IsNot Nothing Then Return s
testParent:
            ' With no root, the walk climbs until a node has no parent.
            If (root Is Nothing) OrElse (o.Collection IsNot root) Then
               o = o.Parent
            Else
               o = Nothing
            End If
            If o IsNot Nothing Then GoTo testSibling
         End If
      End Function
      Public Shared Function GetPreviousObject(ByVal o As HierarchicalObjectBase) As HierarchicalObjectBase
         Return GetPreviousObject(o, Nothing)
      End Function
      ''' <summary>
      ''' Pre-order predecessor: for a first child it is the parent, or Nothing if the node sits
      ''' directly in root; otherwise it is the deepest last descendant of the previous sibling. For
      ''' root [A(B, C), D], D steps back to A and then down to C. A node with a negative Index,
      ''' which is in no collection, gives Nothing.
      ''' </summary>
      Public Shared Function GetPreviousObject(ByVal o As HierarchicalObjectBase, ByVal root As IHierarchicalCollection) As HierarchicalObjectBase
         If o IsNot Nothing Then
            If o.Index = 0 Then
               If (root Is Nothing) OrElse (o.Collection IsNot root) Then
                  Return o.Parent
               Else
                  Return Nothing
               End If
            ElseIf o.Index > 0 Then
               Dim c As IHierarchicalObject = o.GetSibling(o.Index - 1)
               While (c IsNot Nothing) AndAlso (c.Children.Count > 0)
                  c = c.Children.Item(c.Children.Count - 1)
               End While
               If TypeOf c Is HierarchicalObjectBase Then
                  Return DirectCast(c, HierarchicalObjectBase)
               End If
            End If
         End If
      End Function

      Private mParent As HierarchicalObjectBase
      Private mChildren As IHierarchicalCollection
      ''' <summary>
      ''' These flags record that Parent or Children has been loaded or set, which also locks it
      ''' against later assignment.
      ''' </summary>
      Private mHasExpandedParent As Boolean
      Private mHasExpandedChildren As Boolean
      ''' <summary>
      ''' Optional source for lazy loading; without it the node has no parent and an empty child
      ''' collection unless they are set explicitly.
      ''' </summary>
      Private mObjectFactory As IHierarchicalObjectFactory
      Protected Sub New()
         Me.New(Nothing)
      End Sub
      Protected Sub New(ByVal objectFactory As IHierarchicalObjectFactory)
         mObjectFactory = objectFactory
      End Sub
      ''' <summary>
      ''' Supplying parent or children marks it expanded, so the factory is never asked for it and
      ''' the setter will refuse changes; a Nothing children argument becomes an empty collection.
      ''' </summary>
      Protected Sub New(ByVal objectFactory As IHierarchicalObjectFactory, ByVal parent As HierarchicalObjectBase)
         Me.New(objectFactory)
         mHasExpandedParent = True
         mParent = parent
      End Sub
      Protected Sub New(ByVal objectFactory As IHierarchicalObjectFactory, ByVal children As IHierarchicalCollection)
         Me.New(objectFactory)
         mHasExpandedChildren = True
         If children IsNot Nothing Then
            mChildren = children
         Else
            mChildren = New HierarchicalCollection(Of HierarchicalObjectBase)
         End If
      End Sub
      Protected Sub New(ByVal objectFactory As IHierarchicalObjectFactory, ByVal parent As HierarchicalObjectBase, ByVal children As IHierarchicalCollection)
         Me.New(objectFactory)
         mHasExpandedParent = True
         mParent = parent
         mHasExpandedChildren = True
         If children IsNot Nothing Then
            mChildren = children
         Else
            mChildren = New HierarchicalCollection(Of HierarchicalObjectBase)
         End If
      End Sub

      Public Property Parent() As HierarchicalObjectBase
         Get
            ' The factory is asked only once. A result that is not a HierarchicalObjectBase leaves
            ' the parent Nothing, and the request is not repeated.
            If Not mHasExpandedParent Then
               mHasExpandedParent = True
               If mObjectFactory IsNot Nothing Then
                  Dim o As IHierarchicalObject = mObjectFactory.GetParentObject(Me)
                  If TypeOf o Is HierarchicalObjectBase Then mParent = DirectCast(o, HierarchicalObjectBase)
               End If
            End If
            Return mParent
         End Get
         Set(ByVal value As HierarchicalObjectBase)
            ' Assignment is allowed only before any read or earlier assignment.
            If mHasExpandedParent Then
               Throw New InvalidOperationException("Parent cannot be changed once expanded or set.")
            Else
               mHasExpandedParent = True
               mParent = value
            End If
         End Set
      End Property
      ''' <summary>
      ''' Lists the nearest ancestor first and the topmost last; each step may invoke the factory.
      ''' </summary>
      Public ReadOnly Property Ancestors() As SysColl.ICollection
         Get
            Dim result As New SysColl.ArrayList
            Dim a As HierarchicalObjectBase = Me.Parent
            While a IsNot Nothing
               result.Add(a)
               a = a.Parent
            End While
            Return result
         End Get
      End Property
      Public Property Children() As IHierarchicalCollection
         Get
            ' Without a factory the first read creates an empty collection, so the result is
            ' Nothing only if the factory returns Nothing.
            If Not mHasExpandedChildren Then
               mHasExpandedChildren = True
               If mObjectFactory IsNot Nothing Then
                  mChildren = mObjectFactory.GetChildObjects(Me)
               Else : mChildren = New HierarchicalCollection(Of HierarchicalObjectBase)
               End If
            End If
            Return mChildren
         End Get
         Set(ByVal value As IHierarchicalCollection)
            ' Assigning Nothing is ignored and leaves the property unexpanded.
            If mHasExpandedChildren Then
               Throw New InvalidOperationException("Children cannot be changed once expanded or set.")
            ElseIf value IsNot Nothing Then
               mHasExpandedChildren = True
               mChildren = value
            End If
         End Set
      End Property
      ''' <summary>
      ''' Returns the collection this node is associated with, which includes the node itself; it is
      ''' Nothing when that collection is not hierarchical.
      ''' </summary>
      Public ReadOnly Property Siblings() As IHierarchicalCollection
         Get
            Dim Parent As HierarchicalObjectBase = Me.Parent
            If TypeOf Me.Collection Is IHierarchicalCollection Then
               Return DirectCast(Me.Collection, IHierarchicalCollection)
            Else : Return Nothing
            End If
         End Get
      End Property

      ''' <summary>
      ''' Walks up the Parent chain and returns False when o is not found, including when o is this
      ''' node itself.
      ''' </summary>
      Public Function IsAncestor(ByVal o As HierarchicalObjectBase) As Boolean
         Dim a As HierarchicalObjectBase = Me.Parent
         While a IsNot Nothing
            If o Is a Then Return True
            a = a.Parent
         End While
      End Function

      ''' <summary>
      ''' Returns Nothing for an index outside the sibling collection or when there are no siblings.
      ''' </summary>
      Private Function GetSibling(ByVal index As Integer) As HierarchicalObjectBase
         Dim col As IHierarchicalCollection = Me.Siblings
         If (col IsNot Nothing) AndAlso (0 <= index) AndAlso (index < col.Count) Then
            Dim result As IHierarchicalObject = col.Item(index)
            If TypeOf result Is HierarchicalObjectBase Then Return DirectCast(result, HierarchicalObjectBase)
         End If
      End Function

      ''' <summary>
      ''' The interface members are private, so class users see the typed properties; these only
      ''' forward.
      ''' </summary>
      Private ReadOnly Property Children1() As IHierarchicalCollection Implements IHierarchicalObject.Children
         Get
            Return Me.Children
         End Get
      End Property
      Private ReadOnly Property Parent1() As IHierarchicalObject Implements IHierarchicalObject.Parent
         Get
            Return Me.Parent
         End Get
      End Property
      Private ReadOnly Property Siblings1() As IHierarchicalCollection Implements IHierarchicalObject.Siblings
         Get
            Return Me.Siblings
         End Get
      End Property
   End Class
End Namespace
