' Text filter node that compares items by keyword. The text, relationship, case and invert
' settings go straight to TextFilterNode. As its item value provider, it hands every item to a
' shared DefinitionKeywordProvider, which supplies the value to compare.
Imports WeldeMex.Aceit.Util.Filtering

Public Class DefinitionFilter
  Inherits TextFilterNode
  Implements IItemValueProvider

#Region " FIELDS "

  ''' <summary>
  ''' The provider has no fields, so one shared instance serves every filter.
  ''' </summary>
  Private Shared sValueProvider As New DefinitionKeywordProvider

#End Region

#Region " CONSTRUCTORS "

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

#End Region

#Region " IITEMVALUEPROVIDER "

  Private Function IItemValueProvider_GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
    Return sValueProvider.GetValue(item)
  End Function

#End Region

End Class
