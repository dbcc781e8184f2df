Imports WeldeMex.Aceit.Util.Events

Namespace Progress

#Region " ProgressEventArgs "

    ''' <summary>
    ''' The base constructor receives Nothing. Every field is read-only and set only by the
    ''' constructor overloads; a field an overload does not take keeps its default.
    ''' </summary>
    Public Class ProgressEventArgs
        Inherits CancelEventArgs

        Public ReadOnly Message As String
        Public ReadOnly State As ProgressStateEnum

        Public ReadOnly Total As Long
        Public ReadOnly Processed As Long
        ''' <summary>
        ''' Fraction of the work done, not a percentage. For example, 25 processed of 200 gives
        ''' 0.125.
        ''' </summary>
        Public ReadOnly Percent As Decimal

#Region " -- Constructors & Startup --------------------------------------------------------------"

        Public Sub New(ByVal state As ProgressStateEnum)
            MyBase.New(Nothing)
            Me.State = state
        End Sub 'New

        Public Sub New(ByVal state As ProgressStateEnum, ByVal message As String)
            MyBase.New(Nothing)
            Me.State = state
            Me.Message = message
        End Sub 'New

        Public Sub New(ByVal state As ProgressStateEnum, ByVal message As String, ByVal total As Long, ByVal processed As Long)
            MyBase.New(Nothing)
            Me.State = state
            Me.Message = message
            Me.Total = total
            Me.Processed = processed
            ' The division yields a Double that is stored as Decimal. When total is 0, Percent
            ' stays 0 instead of dividing by zero.
            If total <> 0 Then Me.Percent = processed / total
        End Sub 'New

        ''' <summary>
        ''' The percent given here is stored unchanged, without checking it against total or
        ''' processed.
        ''' </summary>
        Public Sub New(ByVal state As ProgressStateEnum, ByVal message As String, ByVal total As Long, ByVal processed As Long, ByVal percent As Decimal)
            MyBase.New(Nothing)
            Me.State = state
            Me.Message = message
            Me.Total = total
            Me.Processed = processed
            Me.Percent = percent
        End Sub 'New

        Public Sub New(ByVal state As ProgressStateEnum, ByVal total As Long, ByVal processed As Long)
            MyBase.New(Nothing)
            Me.State = state
            Me.Total = total
            Me.Processed = processed
            If total <> 0 Then Me.Percent = processed / total
        End Sub 'New

        Public Sub New(ByVal state As ProgressStateEnum, ByVal total As Long, ByVal processed As Long, ByVal percent As Decimal)
            MyBase.New(Nothing)
            Me.State = state
            Me.Total = total
            Me.Processed = processed
            Me.Percent = percent
        End Sub 'New

#End Region

    End Class 'ProgressEventArgs

#End Region

End Namespace 'WeldeMex.Aceit.Util.Progress
