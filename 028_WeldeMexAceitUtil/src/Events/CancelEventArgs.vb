' Event arguments pairing a read-only item with a writable Cancel flag that handlers may set.
Namespace Events
    Public Class CancelEventArgs
        Inherits System.EventArgs

        Public ReadOnly Item As Object
        Public Cancel As Boolean

        Public Sub New(ByVal item As Object)
            Me.Item = item
        End Sub
    End Class
End Namespace
