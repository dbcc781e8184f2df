' Base for objects that report their own changes through the Modified event and leave IsModified
' to subclasses. Subclasses call OnModified after a change. Between BeginUpdate and EndUpdate each
' event is held in a first-in, first-out queue, and EndUpdate then raises the events in order or
' drops them. A subclass may also expose a PropertiesTracker and an AggregatesTracker, which the
' suspend, resume and reset methods switch off, clear and switch back on together.
Imports WeldeMex.Aceit.Util.Events
Imports System.Collections.Generic


Namespace Events
    Public MustInherit Class ModifiedObjectBase
        Implements IModificationSemantics

#Region "Data Members"

        Public Event Modified As IModificationEvents.ModifiedEventHandler Implements IModificationEvents.Modified
        Private mIsUpdating As Boolean
        Private mIsSuspended As Boolean
        ''' <summary>
        ''' Holds ModifiedEventInfo entries only while mIsUpdating is True. Either branch of
        ''' EndUpdate leaves it empty.
        ''' </summary>
        Private mPendingModificationsQueue As New Queue

#End Region

        Public MustOverride ReadOnly Property IsModified() As Boolean Implements IModificationSemantics.IsModified

#Region "Properties"

        Public ReadOnly Property IsUpdating() As Boolean
            Get
                Return mIsUpdating
            End Get
        End Property

        Public ReadOnly Property IsSuspended() As Boolean
            Get
                Return mIsSuspended
            End Get
        End Property

        ''' <summary>
        ''' Returning Nothing means no property tracking, and each tracking method skips a Nothing
        ''' tracker. An override should return the same instance on every call, because suspend
        ''' disables and resume enables whichever instance the property returns at that moment.
        ''' </summary>
        Protected Overridable ReadOnly Property PropertiesTracker() As PropertiesTracker
            Get
                Return Nothing
            End Get
        End Property

        Protected Overridable ReadOnly Property AggregatesTracker() As AggregatesTracker
            Get
                Return Nothing
            End Get
        End Property

#End Region

#Region "Modification Methods"

        ''' <summary>
        ''' Reports a change made by this object itself, with Me as the sender and the member found
        ''' by Runtime.GetCallingMethod as the calling method.
        ''' </summary>
        Protected Sub OnModified()
            ' During an update the event waits in the queue for EndUpdate.
            If mIsUpdating Then
                mPendingModificationsQueue.Enqueue(New ModifiedEventInfo(Me, New ModifiedEventArgs(Runtime.GetCallingMethod)))
            Else
                RaiseEvent Modified(Me, New ModifiedEventArgs(Runtime.GetCallingMethod))
            End If
        End Sub

        ''' <summary>
        ''' Takes a sender and arguments from elsewhere, such as the owner and arguments pair the
        ''' trackers pass to their delegate, and raises or queues them unchanged.
        ''' </summary>
        Protected Overridable Sub OnModified(ByVal sender As Object, ByVal e As ModifiedEventArgs)
            If mIsUpdating Then
                mPendingModificationsQueue.Enqueue(New ModifiedEventInfo(sender, e))
            Else
                RaiseEvent Modified(sender, e)
            End If
        End Sub

#End Region

#Region "Stateful Update Methods"
        ''' <summary>
        ''' Updates do not nest. A second call only sets the flag again, and the first EndUpdate
        ''' ends the update.
        ''' </summary>
        Public Overridable Sub BeginUpdate()
            mIsUpdating = True
        End Sub

        Public Overridable Sub EndUpdate()
            EndUpdate(False)
        End Sub

        ''' <summary>
        ''' When no update is open, neither branch runs and the call does nothing. The flag stays
        ''' True while the queue drains, so a handler that reports a further change enqueues it, and
        ''' the While loop raises that change in the same pass.
        ''' </summary>
        Public Overridable Sub EndUpdate(ByVal discardPendingModifications As Boolean)
            If mIsUpdating AndAlso discardPendingModifications = False Then
                While mPendingModificationsQueue.Count > 0
                    Dim eventInfo As ModifiedEventInfo = CType(mPendingModificationsQueue.Dequeue(), ModifiedEventInfo)
                    RaiseEvent Modified(eventInfo.Sender, eventInfo.e)
                End While
                mIsUpdating = False
            ElseIf mIsUpdating Then
                mPendingModificationsQueue.Clear()
                mIsUpdating = False
            End If
        End Sub
#End Region

#Region "Modification Tracking Methods"

        ''' <summary>
        ''' The mIsSuspended guard makes a second call do nothing. Once disabled,
        ''' PropertiesTracker.SetValue still assigns values but records nothing and raises no event,
        ''' and AggregatesTracker stops listening to its sources.
        ''' </summary>
        Protected Overridable Sub SuspendModificationTracking()
            If mIsSuspended = False Then
                mIsSuspended = True

                If Me.PropertiesTracker IsNot Nothing Then
                    Me.PropertiesTracker.Disable()
                End If

                If Me.AggregatesTracker IsNot Nothing Then
                    Me.AggregatesTracker.Disable()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Resumes tracking with the records made before suspension cleared.
        ''' </summary>
        Protected Sub ResumeModificationTracking()
            ResumeModificationTracking(False)
        End Sub

        ''' <summary>
        ''' Reset runs before Enable. With preservePriorModifications False, the trackers forget
        ''' changes recorded before suspension and the owner starts clean; True keeps those records.
        ''' Nothing happens unless tracking is currently suspended.
        ''' </summary>
        Protected Overridable Sub ResumeModificationTracking(ByVal preservePriorModifications As Boolean)
            If mIsSuspended Then
                If Me.PropertiesTracker IsNot Nothing Then
                    If preservePriorModifications = False Then
                        Me.PropertiesTracker.Reset()
                    End If

                    Me.PropertiesTracker.Enable()
                End If

                If Me.AggregatesTracker IsNot Nothing Then
                    If preservePriorModifications = False Then
                        Me.AggregatesTracker.Reset()
                    End If

                    Me.AggregatesTracker.Enable()
                End If

                mIsSuspended = False
            End If
        End Sub

        ''' <summary>
        ''' Clears both trackers' records without changing whether they are enabled.
        ''' </summary>
        Protected Overridable Sub ResetModificationTracking()
            If Me.PropertiesTracker IsNot Nothing Then _
             Me.PropertiesTracker.Reset()

            If Me.AggregatesTracker IsNot Nothing Then _
             Me.AggregatesTracker.Reset()
        End Sub

#End Region

    End Class
End Namespace
