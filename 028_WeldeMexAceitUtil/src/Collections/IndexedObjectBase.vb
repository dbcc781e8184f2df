' A keyed item that knows the one collection holding it and its position there, and orders itself
' by key. A collection claims it with Associate, passing a position and a change callback, then
' updates the position with SetIndex and releases the item with Disassociate. Subclasses call
' ItemChange to report edits back through that callback.
Option Compare Text


Namespace Collections
   Public MustInherit Class IndexedObjectBase
      Implements IComparable
      ''' <summary>
      ''' -1 marks an object that is in no collection, and Index returns it in that case.
      ''' </summary>
      Private Const NOT_INDEXED As Integer = -1

      Public Delegate Sub ChangeDelegate(ByVal item As IndexedObjectBase)
      Private mOnChanged As ChangeDelegate
      Public Sub New()
      End Sub

      Public MustOverride ReadOnly Property Key() As String
      Private mIndex As Integer = NOT_INDEXED
      Private mCollection As System.Collections.ICollection = Nothing
      ''' <summary>
      ''' An object belongs to one collection at a time: associating it with a second collection
      ''' throws, while passing Nothing to an associated object releases it.
      ''' </summary>
      Friend Sub Associate(Of T As IndexedObjectBase)(ByVal collection As IndexedReadOnlyCollection(Of T), ByVal onChange As ChangeDelegate, ByVal index As Integer)
         If mCollection Is Nothing Then
            mCollection = collection
            mOnChanged = onChange
            mIndex = index
         ElseIf collection Is Nothing Then
            Me.Disassociate()
         Else : Throw New InvalidOperationException("Object is already associated with a collection")
         End If
      End Sub
      Friend Sub Disassociate()
         mIndex = NOT_INDEXED
         mCollection = Nothing
         mOnChanged = Nothing
      End Sub
      ''' <summary>
      ''' Requires an association and a position within 0..Count-1 of that collection.
      ''' </summary>
      Friend Sub SetIndex(ByVal value As Integer)
         If mCollection Is Nothing Then
            Throw New InvalidOperationException
         ElseIf (value < 0) OrElse (value >= mCollection.Count) Then
            Throw New ArgumentOutOfRangeException("value", "Index is invalid for the associated collection")
         Else
            mIndex = value
         End If
      End Sub

      Public ReadOnly Property Index() As Integer
         Get
            Return mIndex
         End Get
      End Property
      Protected Friend ReadOnly Property Collection() As System.Collections.ICollection
         Get
            Return mCollection
         End Get
      End Property


      ''' <summary>
      ''' Keys are compared case-insensitively. Nothing sorts first, so this instance is greater; a
      ''' String is taken as a key; anything else that is not this instance's type or a subtype of
      ''' it throws ArgumentException.
      ''' </summary>
      Public Overridable Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
         If obj Is Nothing Then
            Return 1
         End If
         Dim otherKey As String
         If Me.GetType().IsInstanceOfType(obj) Then
            otherKey = DirectCast(obj, IndexedObjectBase).Key
         ElseIf TypeOf obj Is String Then
            otherKey = DirectCast(obj, String)
         Else : Throw New ArgumentException("obj is not the same type as this instance.")
         End If
         Return String.Compare(Me.Key, otherKey, True)
      End Function
      Public Overrides Function ToString() As String
         Return Me.Key
      End Function

      ''' <summary>
      ''' Calls the callback supplied by the owning collection, and does nothing when the item is
      ''' not associated.
      ''' </summary>
      Protected Sub ItemChange(Of T As IndexedObjectBase)()
         If mOnChanged IsNot Nothing Then mOnChanged(Me)
      End Sub
   End Class
End Namespace
