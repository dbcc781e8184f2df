' Keeps keyed T values in a private Hashtable and raises cancelable events around changes. Add,
' AddRange, Remove and Clear ask QueryAdding or QueryRemoving for each value before touching the
' table, then call NotifyAdded or NotifyRemoved. Those attach or detach a relay of each value's
' Modified event and raise one Added or Removed per call. The non-generic IDictionary members
' route through type-checked overloads that silently ignore keys or values not of K and T. The
' Events flag silences Added, Removed and Modified, but never Adding or Removing.
Option Compare Text

Imports WeldeMex.Aceit.Util.Events

Namespace Collections
Public Class GenericDictionary(Of K, T)
    Implements IDictionary
    Implements IEnumerable(Of T)
    Implements ICollectionEvents
    Implements IModificationEvents
#Region " Events "
    Public Event Adding(ByVal sender As Object, ByVal e As Events.CancelEventArgs) Implements ICollectionEvents.Adding
    Public Event Added(ByVal sender As Object, ByVal e As Events.CollectionEventArgs) Implements ICollectionEvents.Added
    Public Event Removing(ByVal sender As Object, ByVal e As Events.CancelEventArgs) Implements ICollectionEvents.Removing
    Public Event Removed(ByVal sender As Object, ByVal e As Events.CollectionEventArgs) Implements ICollectionEvents.Removed
    Public Event Modified(ByVal sender As Object, ByVal e As Events.ModifiedEventArgs) Implements IModificationEvents.Modified
#End Region
#Region " Data Members "
    ''' <summary>
    ''' Only store of entries; Keys, Values, CopyTo and all enumerators read straight from this
    ''' table.
    ''' </summary>
    Private mInnerList As New Hashtable
    Private mEvents As Boolean = True
#End Region
#Region " Constructors "
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' No handler can be attached during construction, so every entry whose key is K and whose
    ''' value is a non-null T is taken. Other entries are skipped without error.
    ''' </summary>
    Public Sub New(ByVal dictionary As IDictionary)
        MyBase.New()
        Me.AddRange(dictionary)
    End Sub
#End Region
#Region " State "
    ''' <summary>
    ''' Reading a missing key yields Nothing from the Hashtable. Setting works for new and existing
    ''' keys alike, skips Adding and Added, and raises only Modified. When a different object
    ''' replaces a value that raises Modified, its relay is detached first; assigning the same
    ''' object again keeps its subscription.
    ''' </summary>
    Default Public Overloads Overridable Property Item(ByVal key As K) As T
        Get
            Return mInnerList(key)
        End Get
        Set(ByVal value As T)
            Dim previous As Object = mInnerList(key)
            If TypeOf previous Is IModificationEvents AndAlso Not Object.ReferenceEquals(previous, value) Then
                RemoveHandler DirectCast(previous, IModificationEvents).Modified, AddressOf OnItemModified
            End If
            mInnerList(key) = value
            If Me.mEvents Then
                RaiseEvent Modified(Me, New Events.ModifiedEventArgs(Runtime.GetCallingMethod()))
            End If
        End Set
    End Property
    Default Public Overloads Property Item(ByVal key As Object) As Object Implements IDictionary.Item
        Get
            Return mInnerList(key)
        End Get
        Set(ByVal value As Object)
            ' Assignments whose key is not K, or whose value is not T, are dropped without error.
            ' A Nothing value also fails the TypeOf test, so it is ignored.
            If TypeOf key Is K AndAlso TypeOf value Is T Then
                Me(DirectCast(key, K)) = DirectCast(value, T)
            End If
        End Set
    End Property
    Public Overridable ReadOnly Property Count() As Integer Implements IDictionary.Count
        Get
            Return mInnerList.Count
        End Get
    End Property
    Public ReadOnly Property Keys() As ICollection Implements IDictionary.Keys
        Get
            Return mInnerList.Keys
        End Get
    End Property
    Public ReadOnly Property Values() As ICollection Implements IDictionary.Values
        Get
            Return mInnerList.Values
        End Get
    End Property
    Public ReadOnly Property IsFixedSize() As Boolean Implements IDictionary.IsFixedSize
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsReadOnly() As Boolean Implements IDictionary.IsReadOnly
        Get
            Return False
        End Get
    End Property
    Public Property Events() As Boolean
        Get
            Return mEvents
        End Get
        Set(ByVal value As Boolean)
            mEvents = value
        End Set
    End Property
    Private ReadOnly Property IsSynchronized() As Boolean Implements ICollection.IsSynchronized
        Get
            Return mInnerList.IsSynchronized
        End Get
    End Property
    Private ReadOnly Property SyncRoot() As Object Implements ICollection.SyncRoot
        Get
            Return mInnerList.SyncRoot
        End Get
    End Property
#End Region
#Region " Add Operations "
    ''' <summary>
    ''' Order is cancel check, then insert, then notify. Hashtable.Add throws ArgumentException on a
    ''' duplicate key after Adding handlers already approved the item, and no Added is raised then.
    ''' A Nothing item is refused by QueryAdding, so nothing is stored.
    ''' </summary>
    Public Overridable Overloads Sub Add(ByVal key As K, ByVal item As T)
        If Me.QueryAdding(item) Then
            mInnerList.Add(key, item)
            Me.NotifyAdded(New T() {item})
        End If
    End Sub
    ''' <summary>
    ''' Backs IDictionary.Add; a key or item of the wrong type is ignored instead of throwing.
    ''' </summary>
    Protected Overloads Sub Add(ByVal key As Object, ByVal item As Object)
        If TypeOf key Is K AndAlso TypeOf item Is T Then
            Me.Add(DirectCast(key, K), DirectCast(item, T))
        End If
    End Sub
    Private Sub IDictionaryAdd(ByVal key As Object, ByVal item As Object) Implements IDictionary.Add
        Me.Add(key, item)
    End Sub
    ''' <summary>
    ''' Passes the other dictionary's table to the IDictionary overload, so the same per-entry
    ''' filtering and cancel checks apply.
    ''' </summary>
    Public Overloads Sub AddRange(ByVal dictionary As GenericDictionary(Of K, T))
        If Not dictionary Is Nothing Then
            AddRange(dictionary.mInnerList)
        End If
    End Sub
    ''' <summary>
    ''' Collects accepted values and calls NotifyAdded once at the end, so listeners get a single
    ''' Added. Example: with three entries where one key is not K and one value is Nothing, one
    ''' value is stored and Added carries one item. If nothing survives, no Added is raised.
    ''' </summary>
    Public Overloads Sub AddRange(ByVal dictionary As IDictionary)
        If Not dictionary Is Nothing Then
            Dim items As New List(Of T)
            Dim key As Object
            Dim entry As Object
            For Each key In dictionary.Keys
                If TypeOf key Is K Then
                    entry = dictionary.Item(key)
                    If TypeOf entry Is T Then
                        Dim value As T = DirectCast(entry, T)
                        If Me.QueryAdding(value) Then
                            ' Here an existing key is overwritten instead of throwing as Add does, and the
                            ' replaced value is no longer relayed.
                            If TypeOf mInnerList.Item(key) Is IModificationEvents Then
                                RemoveHandler DirectCast(mInnerList.Item(key), IModificationEvents).Modified, AddressOf OnItemModified
                            End If
                            mInnerList.Item(key) = value
                            items.Add(value)
                        End If
                    End If
                End If
            Next
            Me.NotifyAdded(items.ToArray)
        End If
    End Sub
#End Region
#Region " Remove Operations "
    ''' <summary>
    ''' A missing key reads Nothing, which fails the TypeOf test, so no events fire. A cancelled
    ''' removal keeps the entry. Both cases return the default of T.
    ''' </summary>
    Public Overloads Overridable Function Remove(ByVal key As K) As T
        Dim item As Object = mInnerList(key)
        If TypeOf item Is T Then
            Dim value As T = DirectCast(item, T)
            If Me.QueryRemoving(value) Then
                mInnerList.Remove(key)
                Me.NotifyRemoved(New T() {value})
                Return value
            End If
        End If
    End Function
    ''' <summary>
    ''' Backs IDictionary.Remove; a key not of type K is ignored.
    ''' </summary>
    Protected Overloads Sub Remove(ByVal key As Object)
        If TypeOf key Is K Then
            Me.Remove(DirectCast(key, K))
        End If
    End Sub
    Private Sub IDictionaryRemove(ByVal key As Object) Implements IDictionary.Remove
        Me.Remove(key)
    End Sub
    Public Sub Clear() Implements IDictionary.Clear
        ' Snapshots the keys, because removing from a Hashtable while enumerating its Keys would
        ' make the enumerator throw.
        Dim keyList As New ArrayList(mInnerList.Keys)
        Dim removed As New List(Of T)
        Dim key As Object
        Dim o As Object
        Dim value As T
        For Each key In keyList
            o = mInnerList.Item(key)
            If TypeOf o Is T Then
                value = DirectCast(o, T)
                ' Each value is checked on its own, so cancelled entries stay. Entries whose value
                ' is not T, such as Nothing, also stay, and Count can remain above zero after
                ' Clear.
                If Me.QueryRemoving(value) Then
                    mInnerList.Remove(key)
                    removed.Add(value)
                End If
            End If
        Next
        ' Raises one Removed for everything actually removed, and none if nothing was.
        Me.NotifyRemoved(removed.ToArray)
    End Sub
#End Region
#Region " Enumeration "
    ''' <summary>
    ''' Hashtable.CopyTo writes DictionaryEntry pairs, not bare T values, so the target array must
    ''' accept DictionaryEntry.
    ''' </summary>
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements ICollection.CopyTo
        mInnerList.CopyTo(array, index)
    End Sub
    Public Function Contains(ByVal key As Object) As Boolean Implements IDictionary.Contains
        Return mInnerList.Contains(key)
    End Function
    Private Function GetEnumerator() As IDictionaryEnumerator Implements IDictionary.GetEnumerator
        Return mInnerList.GetEnumerator
    End Function
    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return mInnerList.GetEnumerator
    End Function
    ''' <summary>
    ''' Typed enumeration yields only the values, in Hashtable order, while the two non-generic
    ''' enumerators above yield DictionaryEntry pairs.
    ''' </summary>
    Private Function GetGenericEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Dim enumerator As New GenericEnumeratorAdapter(Of T)(mInnerList.Values.GetEnumerator)
        Return enumerator
    End Function
#End Region
#Region " Protected Methods "
    Protected Sub OnModified(ByVal sender As Object, ByVal e As Events.ModifiedEventArgs)
        If Me.mEvents Then
            RaiseEvent Modified(sender, e)
        End If
    End Sub
    Private Sub OnItemModified(ByVal sender As Object, ByVal e As Events.ModifiedEventArgs)
        If Me.mEvents Then
            RaiseEvent Modified(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' A Nothing item raises no Adding event and falls through to the default False, so null values
    ''' are refused. Otherwise the result is True unless a handler set Cancel.
    ''' </summary>
    Protected Overridable Function QueryAdding(ByVal item As T) As Boolean
        If Not item Is Nothing Then
            Dim e As New Events.CancelEventArgs(item)
            RaiseEvent Adding(Me, e)
            Return Not e.Cancel
        End If
    End Function
    Protected Overridable Function QueryRemoving(ByVal item As T) As Boolean
        If Not item Is Nothing Then
            Dim e As New Events.CancelEventArgs(item)
            RaiseEvent Removing(Me, e)
            Return Not e.Cancel
        End If
    End Function
    ''' <summary>
    ''' Subscribes values even when Events is off. Added is raised only for a non-empty batch with
    ''' Events on.
    ''' </summary>
    Protected Overridable Sub NotifyAdded(ByVal items() As T)
        If Not items Is Nothing Then
            For Each item As T In items
                If TypeOf item Is IModificationEvents Then
                    AddHandler DirectCast(item, IModificationEvents).Modified, AddressOf OnItemModified
                End If
            Next
            If Me.mEvents AndAlso items.Length > 0 Then
                RaiseEvent Added(Me, New Events.CollectionEventArgs(items))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Detaches the relay so removed values stop raising this dictionary's Modified, then raises
    ''' one Removed for a non-empty batch.
    ''' </summary>
    Protected Overridable Sub NotifyRemoved(ByVal items() As T)
        If Not items Is Nothing Then
            For Each item As T In items
                If TypeOf item Is IModificationEvents Then
                    RemoveHandler DirectCast(item, IModificationEvents).Modified, AddressOf OnItemModified
                End If
            Next
            If Me.mEvents AndAlso items.Length > 0 Then
                RaiseEvent Removed(Me, New Events.CollectionEventArgs(items))
            End If
        End If
    End Sub
#End Region
End Class
''' <summary>
''' Presents a non-generic enumerator as IEnumerator(Of T). Being a structure, it is boxed when
''' returned through the interface, so the caller advances that one boxed copy.
''' </summary>
Public Structure GenericEnumeratorAdapter(Of T)
    Implements IEnumerator(Of T)
    Private Inner As IEnumerator
    Public Sub New(ByVal Inner As IEnumerator)
        Me.Inner = Inner
    End Sub
    Public ReadOnly Property Current() As T Implements IEnumerator(Of T).Current
        Get
            ' An element that is not T, Nothing included, yields the default of T instead of
            ' throwing.
            If TypeOf Inner.Current Is T Then
                Return DirectCast(Inner.Current, T)
            End If
        End Get
    End Property
    Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
        Get
            Return Inner.Current
        End Get
    End Property
    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Return Inner.MoveNext()
    End Function
    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        Inner.Reset()
    End Sub
    ''' <summary>
    ''' Forwards disposal only when the wrapped enumerator implements IDisposable; otherwise it does
    ''' nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If TypeOf Inner Is IDisposable Then
            DirectCast(Inner, IDisposable).Dispose()
        End If
    End Sub
End Structure
End Namespace
