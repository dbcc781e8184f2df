' A writable form of the indexed collection: each public method forwards to a protected add,
' insert or remove operation of the base, so the base's gates, sorting and notifications all
' apply. An optional ItemFactory lets Add create new items from a key.
Option Compare Text

Imports SysColl = System.Collections


Namespace Collections
   Public Class IndexedCollection(Of T As IndexedObjectBase)
      Inherits Util.Collections.IndexedReadOnlyCollection(Of T)


      Public Sub New()
      End Sub
      Public Sub New(ByVal owner As Object)
         MyBase.New(owner)
      End Sub
      ''' <summary>
      ''' These constructors set no items; the factory is used only by Add(key).
      ''' </summary>
      Public Sub New(ByVal itemFactory As ItemFactory)
         mItemFactory = itemFactory
      End Sub
      Public Sub New(ByVal owner As Object, ByVal itemFactory As ItemFactory)
         MyBase.New(owner)
         mItemFactory = itemFactory
      End Sub
      Public Sub New(ByVal ParamArray values() As T)
         MyBase.New(values)
      End Sub
      Public Sub New(ByVal owner As Object, ByVal ParamArray values() As T)
         MyBase.New(owner, values)
      End Sub
      Public Sub New(ByVal values As SysColl.IEnumerable)
         MyBase.New(values)
      End Sub
      Public Sub New(ByVal owner As Object, ByVal values As SysColl.IEnumerable)
         MyBase.New(owner, values)
      End Sub


      Public Overridable Function Add() As T
         Return Add(String.Empty)
      End Function
      ''' <summary>
      ''' Without a factory this throws InvalidOperationException naming T. The created item is
      ''' returned whether or not _Add accepted it; Add(item) gives the position instead.
      ''' </summary>
      Public Overridable Function Add(ByVal key As String) As T
         If mItemFactory IsNot Nothing Then
            Dim item As T = mItemFactory.Invoke(key)
            _Add(item)
            Return item
         ElseIf mItemFactory Is Nothing Then
            Throw New InvalidOperationException(String.Format("{0} factory not provided", TypeName(GetType(T))))
         Else : Return Nothing
         End If
      End Function
      Public Overridable Function Add(ByVal item As T) As Integer
         Return _Add(item)
      End Function
      Public Overridable Sub AddRange(ByVal ParamArray items() As T)
         _AddRange(items)
      End Sub
      Public Overridable Sub AddRange(ByVal items As SysColl.IEnumerable)
         MyBase._AddRange(items)
      End Sub
      Public Overridable Sub Insert(ByVal index As Integer, ByVal item As T)
         Me._Insert(index, item)
      End Sub
      Public Overridable Sub RemoveAt(ByVal index As Integer)
         Me._RemoveAt(index)
      End Sub
      Public Overridable Function Remove(ByVal item As T) As Integer
         Return Me._Remove(item)
      End Function
      Public Overridable Function Remove(ByVal key As String) As Integer
         Return Me._Remove(key)
      End Function
      Public Overridable Sub Clear()
         Me._Clear()
      End Sub

      ''' <summary>
      ''' Builds a new T for a key; inside this class it is called only by Add(key).
      ''' </summary>
      Public Delegate Function ItemFactory(ByVal key As String) As T
      Private mItemFactory As ItemFactory
   End Class
End Namespace
