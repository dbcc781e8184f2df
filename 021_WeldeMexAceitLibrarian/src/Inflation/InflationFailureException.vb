  Namespace Inflation
  ''' <summary>
  ''' Represents a failure that occurs during one or more inflation operations.
  ''' </summary>
  Public Class InflationFailureException
    Inherits Exception

#Region " Constructors "

    ''' <summary>
    ''' Message only; no constructor accepts an inner exception.
    ''' </summary>
    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub ' New

#End Region ' Constructors

  End Class ' InflationFailureException
End Namespace
