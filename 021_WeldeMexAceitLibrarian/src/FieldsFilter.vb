' Text filter node that offers an item's values as a collection instead of a single value.
' GetValues returns every field value of an IFields item through one shared FieldsProvider, and
' Nothing for any other item. The provider's FieldId is never set, and GetValues does not use it.
Imports System.Collections
Imports WeldeMex.Aceit.Util.Filtering

Public Class FieldsFilter
  Inherits TextFilterNode
  Implements IItemValuesProvider

#Region " FIELDS "

  Private Shared sValueProvider As New FieldsProvider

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

#Region " METHODS "

  Public Function GetValues(ByVal item As Object) As ICollection Implements IItemValuesProvider.GetValues
    Return sValueProvider.GetValues(item)
  End Function

#End Region

End Class
