' Text filter node that compares one chosen field of an item. It owns a private FieldsProvider
' whose FieldId is set by the constructors or by the FieldId property, and every value request
' goes to that provider. An IFields item yields that field's text, a string yields itself, and
' other items yield Nothing.
Imports WeldeMex.Aceit.Util.Filtering

Public Class FieldFilter
  Inherits TextFilterNode
  Implements IItemValueProvider

#Region " FIELDS "

  ''' <summary>
  ''' Each instance has its own provider because each filter keeps its own FieldId. The
  ''' parameterless constructor leaves that FieldId at the enum's default.
  ''' </summary>
  Private mValueProvider As New FieldsProvider

#End Region

#Region " CONSTRUCTORS "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal fieldId As FieldIdEnum, ByVal text As String)
    MyBase.New(text)
    mValueProvider.FieldId = fieldId
  End Sub

  Public Sub New(ByVal fieldId As FieldIdEnum, ByVal text As String, ByVal textualRelationship As TextualRelationshipEnum, ByVal caseInsensitive As Boolean)
    MyBase.New(text, textualRelationship, caseInsensitive)
    mValueProvider.FieldId = fieldId
  End Sub

  Public Sub New(ByVal fieldId As FieldIdEnum, ByVal text As String, ByVal textualRelationship As TextualRelationshipEnum, ByVal caseInsensitive As Boolean, ByVal invert As Boolean)
    MyBase.New(text, textualRelationship, caseInsensitive, invert)
    mValueProvider.FieldId = fieldId
  End Sub

#End Region

#Region " PROPERTIES "
  Public Property FieldId() As FieldIdEnum
    Get
      Return mValueProvider.FieldId
    End Get

    Set(ByVal value As FieldIdEnum)
      mValueProvider.FieldId = value
    End Set
  End Property

#End Region

#Region " METHODS "

#End Region

#Region " IITEMVALUEPROVIDER "

  Private Function IItemValueProvider_GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
    Return mValueProvider.GetValue(item)
  End Function

#End Region

End Class
