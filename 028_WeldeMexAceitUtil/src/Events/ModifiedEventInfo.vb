' Holds one sender and argument pair that ModifiedObjectBase queues during an update and raises at
' EndUpdate.
Namespace Events
    Class ModifiedEventInfo
        Public Sender As Object
        Public e As ModifiedEventArgs

        Public Sub New(ByVal sender As Object, ByVal e As ModifiedEventArgs)
            Me.Sender = sender
            Me.e = e
        End Sub
    End Class
End Namespace
