  Namespace Inflation
  ''' <summary>
  ''' An exception that is raised in an inflation context if a specified
  ''' appropriation cannot be found in the inflation library.
  ''' </summary>
  Public Class AppropriationNotFoundException
    Inherits Exception

#Region " Constructors "

    ''' <summary>
    ''' Takes only a message, so no inner exception can be attached to it.
    ''' </summary>
    Public Sub New(ByVal message As String)
      MyBase.New(message)
    End Sub ' New

#End Region ' Constructors

  End Class ' AppropriationNotFoundException
End Namespace
