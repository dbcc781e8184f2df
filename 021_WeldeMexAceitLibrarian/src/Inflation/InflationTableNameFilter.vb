' Text filter node that matches items on their inflation table name. The constructors only forward
' the text, relationship, case and invert options to TextFilterNode. The value for each item comes
' from one InflationTableNameProvider shared by all instances.
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Filtering

Namespace Inflation

  ''' <summary>
  ''' Represents a filter node used for determining whether or not an inflation
  ''' table value matches the filter criteria.
  ''' </summary>
  <ComVisible(True)> _
  <Guid("e775ac0c-85f9-4428-971f-a894639318a7")> _
  Public Class InflationTableNameFilter
    Inherits TextFilterNode
    Implements IItemValueProvider

    Private Shared sValueProvider As New InflationTableNameProvider


    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal text As String)
      MyBase.New(text)
    End Sub
    Public Sub New(ByVal text As String, ByVal textualRelationship As TextualRelationshipEnum, ByVal caseInsensitive As Boolean)
      MyBase.New(text, textualRelationship, caseInsensitive)
    End Sub
    Public Sub New(ByVal text As String, ByVal textualRelationship As TextualRelationshipEnum, ByVal caseInsensitive As Boolean, ByVal invert As Boolean)
      MyBase.New(text, textualRelationship, caseInsensitive, invert)
    End Sub


    ''' <summary>
    ''' Private but bound to IItemValueProvider.GetValue, so it is reached only through the
    ''' interface; items that are neither table names nor strings yield Nothing.
    ''' </summary>
    Private Function GetFilterValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
      Return sValueProvider.GetValue(item)
    End Function

  End Class

End Namespace
