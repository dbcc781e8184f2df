Imports System.Collections.Generic

Namespace Events
    ''' <summary>
    ''' Tracks which items or collection members have a pending change. A missing key means no
    ''' change, Nothing means the item was edited in place, False means one unmatched add or remove,
    ''' and True means an add or remove plus an edit.
    ''' </summary>
    Public Class AggregatesTracker
        Private mOwner As IModificationSemantics
        Private mModifiedEvent As ModifiedEventDelegate

        ''' <summary>
        ''' Keys are matched by the item's Equals and GetHashCode, so two equal items share one
        ''' entry.
        ''' </summary>
        Private mModifiedAggregates As New Hashtable
        Private mEventSources As New ArrayList

        ''' <summary>
        ''' The constructor subscribes to every qualifying source, so the tracker starts enabled.
        ''' </summary>
        Public Sub New(ByVal owner As IModificationSemantics, ByVal modifiedEvent As ModifiedEventDelegate, ByVal ParamArray eventSources() As Object)
            mOwner = owner
            mModifiedEvent = modifiedEvent

            AddAggregates(eventSources)

            Enable()
        End Sub

        Public ReadOnly Property HasModifiedItems() As Boolean
            Get
                Return (mModifiedAggregates.Count > 0)
            End Get
        End Property

        ''' <summary>
        ''' Sources that raise neither event type are dropped silently. Sources added after
        ''' construction are not subscribed until Enable runs.
        ''' </summary>
        Public Sub AddAggregates(ByVal ParamArray eventSources() As Object)
            Dim eventSource As Object
            For Each eventSource In eventSources
                If TypeOf eventSource Is IModificationEvents OrElse _
                 TypeOf eventSource Is ICollectionEvents Then
                    mEventSources.Add(eventSource)
                End If
            Next
        End Sub

        Public Sub Reset()
            mModifiedAggregates.Clear()
        End Sub

        ''' <summary>
        ''' AddHandler does not check for an existing subscription, so calling Enable twice without
        ''' Disable in between makes each event handled twice.
        ''' </summary>
        Public Sub Enable()
            Dim source As Object
            Dim modificationSource As IModificationEvents
            Dim collectionSource As ICollectionEvents
            For Each source In mEventSources
                If TypeOf source Is IModificationEvents Then
                    modificationSource = CType(source, IModificationEvents)
                    AddHandler modificationSource.Modified, AddressOf OnItemModified
                End If

                If TypeOf source Is ICollectionEvents Then
                    collectionSource = CType(source, ICollectionEvents)
                    AddHandler collectionSource.Added, AddressOf OnItemAdded
                    AddHandler collectionSource.Removed, AddressOf OnItemRemoved
                End If
            Next
        End Sub

        ''' <summary>
        ''' Disable keeps the recorded state; only Reset clears it.
        ''' </summary>
        Public Sub Disable()
            Dim source As Object
            Dim modificationSource As IModificationEvents
            Dim collectionSource As ICollectionEvents
            For Each source In mEventSources
                If TypeOf source Is IModificationEvents Then
                    modificationSource = CType(source, IModificationEvents)
                    RemoveHandler modificationSource.Modified, AddressOf OnItemModified
                End If

                If TypeOf source Is ICollectionEvents Then
                    collectionSource = CType(source, ICollectionEvents)
                    RemoveHandler collectionSource.Added, AddressOf OnItemAdded
                    RemoveHandler collectionSource.Removed, AddressOf OnItemRemoved
                End If
            Next
        End Sub

        ' when any item in the collection has been modified consider the collection modified
        ' unless it was also reverted. in which case we remove the sender from the list of 
        ' modified items. if we are still modified then notify the workbook that one of its
        ' items has been modified (we are bubbling the event up).
        Private Sub OnItemModified(ByVal sender As Object, ByVal e As ModifiedEventArgs)
            ' isReverted stays False unless a revert leaves the owner unmodified. The event at the
            ' end is raised on every call, reverted or not.
            Dim isReverted As Boolean
            If e.IsReverted = False Then
                ' if this is the first time this item has been modified then add it to the list
                If mModifiedAggregates.ContainsKey(sender) = False Then
                    mModifiedAggregates.Add(sender, Nothing)
                ElseIf mModifiedAggregates(sender) IsNot Nothing Then
                    ' An item already pending an add or remove is now also edited.
                    mModifiedAggregates(sender) = True
                End If
            Else
                If mModifiedAggregates.ContainsKey(sender) Then
                    Dim pendingState As Object = mModifiedAggregates(sender)

                    ' we've detected this event being modified and reverted prior to detection of the add event
                    If pendingState IsNot Nothing Then
                        ' Only the edit is undone. The unmatched add or remove is still pending,
                        ' so the owner is not reported as reverted.
                        mModifiedAggregates(sender) = False
                    Else
                        mModifiedAggregates.Remove(sender)
                        ' because we are sinking an event of the container and bubbling
                        ' the modification event up, any modification of the container 
                        ' will be assumed to be caused by its items.  a revert here
                        ' may have actually addressed some other modifications to the 
                        ' collection and due this revert its no longer modified
                        isReverted = Not mOwner.IsModified
                    End If
                Else
                    ' The item is not tracked here, so only the owner's own IsModified can say
                    ' whether anything is still changed.
                    isReverted = Not mOwner.IsModified
                End If
            End If

            mModifiedEvent(mOwner, New ModifiedEventArgs(Nothing, isReverted))
        End Sub

        Private Sub OnItemAdded(ByVal sender As Object, ByVal e As CollectionEventArgs)
            ' if the item was previous have been removed but then added back in, then
            ' remove its pending remove state recording the fact it alread reflects its
            ' original state
            Dim item As Object
            For Each item In e.Items
                If mModifiedAggregates.ContainsKey(item) = False Then
                    ' The first add or remove of an item is recorded as a single pending change.
                    mModifiedAggregates.Add(item, False)
                Else
                    Dim pendingState As Object = mModifiedAggregates(item)
                    If pendingState Is Nothing Then
                        ' An item edited in place (Nothing) and then added now carries both
                        ' changes.
                        mModifiedAggregates(item) = True
                    Else
                        Dim isPending As Boolean = CBool(pendingState)
                        If Not isPending Then
                            ' An add after a remove cancels out. For example, removing X and then
                            ' adding X back leaves no entry for X.
                            mModifiedAggregates.Remove(item)
                        Else
                            ' The add cancels the earlier remove, but the edit remains, so the
                            ' entry goes back to Nothing.
                            mModifiedAggregates(item) = Nothing
                        End If
                    End If
                End If
            Next

            ' Raised once per batch, after all items are processed. IsReverted is True when the
            ' owner no longer reports changes.
            mModifiedEvent(mOwner, New ModifiedEventArgs(Nothing, Not mOwner.IsModified))
        End Sub

        ''' <summary>
        ''' Mirrors OnItemAdded, so a remove cancels a pending add of the same item.
        ''' </summary>
        Private Sub OnItemRemoved(ByVal sender As Object, ByVal e As CollectionEventArgs)
            ' if the item was previously added but then removed from the collection, then
            ' remove its pending add state recording the fact it already reflects its original state
            Dim item As Object
            For Each item In e.Items
                If mModifiedAggregates.ContainsKey(item) = False Then
                    mModifiedAggregates.Add(item, False)
                Else
                    Dim pendingState As Object = mModifiedAggregates(item)
                    If pendingState Is Nothing Then
                        mModifiedAggregates(item) = True
                    Else
                        Dim isPending As Boolean = CBool(pendingState)
                        If Not isPending Then
                            mModifiedAggregates.Remove(item)
                        Else
                            mModifiedAggregates(item) = Nothing
                        End If
                    End If
                End If
            Next

            mModifiedEvent(mOwner, New ModifiedEventArgs(Nothing, Not mOwner.IsModified))
        End Sub

    End Class
End Namespace
