' Adds the mutating half over GenericReadOnlyCollection: the public mutators only forward to the
' base class's underscore methods, and the overridden hooks supply the veto and notification
' steps. QueryAdding and QueryRemoving let Adding and Removing handlers cancel a single item.
' NotifyAdded and NotifyRemoved attach or detach a relay to each item's own Modified event, then
' raise one Added or Removed per batch. The Events flag silences Added, Removed and Modified, but
' never Adding or Removing, so handlers can still cancel changes while it is off.
Option Compare Text

Imports WeldeMex.Aceit.Util.Events

Namespace Collections
Public Class GenericCollection(Of T)
    Inherits GenericReadOnlyCollection(Of T)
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
    Private mEvents As Boolean = True
#End Region
#Region " Constructors "
    Public Sub New(ByVal owner As Object)
        MyBase.New(owner)
    End Sub
    ''' <summary>
    ''' Also the constructor without arguments (no items), so subclasses have one to call.
    ''' </summary>
    Public Sub New(ByVal ParamArray items As T())
        MyBase.New(items)
    End Sub
    Public Sub New(ByVal owner As Object, ByVal ParamArray items As T())
        MyBase.New(owner, items)
    End Sub
    Public Sub New(ByVal items As IEnumerable)
        MyBase.New(items)
    End Sub
    Public Sub New(ByVal owner As Object, ByVal items As IEnumerable)
        MyBase.New(owner, items)
    End Sub
#End Region
#Region " Properties "
    ''' <summary>
    ''' When False, Added, Removed and relayed Modified events are suppressed, but items are still
    ''' subscribed and unsubscribed. Turning it back on therefore resumes relaying for items added
    ''' meanwhile.
    ''' </summary>
    Public Property Events() As Boolean
        Get
            Return mEvents
        End Get
        Set(ByVal value As Boolean)
            mEvents = value
        End Set
    End Property
#End Region
#Region " Public Methods "
    ''' <summary>
    ''' Each mutator forwards to the base class's underscore method of the same name and returns its
    ''' result unchanged.
    ''' </summary>
    Public Overridable Overloads Function Add(ByVal item As T) As Integer
        Return _Add(item)
    End Function
    Public Overridable Overloads Sub AddRange(ByVal ParamArray items As T())
        Call _AddRange(items)
    End Sub
    Public Overridable Overloads Sub AddRange(ByVal items As IEnumerable)
        Call _AddRange(items)
    End Sub
    Public Overridable Overloads Function Insert(ByVal index As Integer, ByVal item As T) As Boolean
        Return _Insert(index, item)
    End Function
    Public Overridable Overloads Sub Move(ByVal index As Integer, ByVal item As T)
        Call _Move(index, item)
    End Sub
    Public Overridable Overloads Function RemoveAt(ByVal index As Integer) As T
        Return _RemoveAt(index)
    End Function
    Public Overridable Overloads Function Remove(ByVal item As T) As Integer
        Return _Remove(item)
    End Function
    Public Overridable Overloads Sub Clear()
        Call _Clear()
    End Sub
#End Region
#Region " Protected Methods "
    Protected Sub OnModified(ByVal sender As Object, ByVal e As Events.ModifiedEventArgs)
        If Me.mEvents Then
            RaiseEvent Modified(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' Target of the handlers attached in NotifyAdded; it passes the item's sender and arguments
    ''' through unchanged, so listeners see which element changed.
    ''' </summary>
    Private Sub OnItemModified(ByVal sender As Object, ByVal e As Events.ModifiedEventArgs)
        If Me.mEvents Then
            RaiseEvent Modified(sender, e)
        End If
    End Sub
    ''' <summary>
    ''' A Nothing item raises no Adding event and falls through to the Boolean default False, so
    ''' null items are refused. Otherwise the result is the inverse of Cancel after all handlers
    ''' ran, so one handler setting Cancel yields False.
    ''' </summary>
    Protected Overrides Function QueryAdding(ByVal item As T) As Boolean
        If Not item Is Nothing Then
            Dim e As New Events.CancelEventArgs(item)
            RaiseEvent Adding(Me, e)
            Return Not e.Cancel
        End If
    End Function
    Protected Overrides Function QueryRemoving(ByVal item As T) As Boolean
        If Not item Is Nothing Then
            Dim e As New Events.CancelEventArgs(item)
            RaiseEvent Removing(Me, e)
            Return Not e.Cancel
        End If
    End Function
    ''' <summary>
    ''' Subscribes each item that raises Modified before announcing the batch. An empty array
    ''' subscribes nothing and raises no Added; the index is not used here.
    ''' </summary>
    Protected Overrides Sub NotifyAdded(ByVal index As Integer, ByVal items() As T)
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
    ''' Mirror of NotifyAdded: detaches the relay so removed items stop raising this collection's
    ''' Modified, then raises one Removed for the batch.
    ''' </summary>
    Protected Overrides Sub NotifyRemoved(ByVal index As Integer, ByVal items() As T)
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
End Namespace
