' Event arguments for a change. They carry the method that made it, or Nothing when
' AggregatesTracker reports it, and whether the owner has returned to unmodified.
Imports System.Reflection
Imports System.Runtime.CompilerServices

Namespace Events
    Public Class ModifiedEventArgs
        Inherits EventArgs

        Public ReadOnly CallingMethod As MethodBase
        ''' <summary>
        ''' This stays False unless the two-argument constructor sets it. PropertiesTracker passes
        ''' True only when a value returns to its first recorded original and the owner no longer
        ''' reports IsModified.
        ''' </summary>
        Public ReadOnly IsReverted As Boolean

        Public Sub New(ByVal callingMethod As MethodBase)
            Me.CallingMethod = callingMethod
        End Sub

        Public Sub New(ByVal callingMethod As MethodBase, ByVal isReverted As Boolean)
            Me.CallingMethod = callingMethod
            Me.IsReverted = isReverted
        End Sub
    End Class
End Namespace
