' Declares IFields, the indexed view of per-field strings that FieldsProvider reads. It also
' declares FieldCollection, a dictionary from FieldIdEnum to string that converts to and from XML
' attributes keyed by enum member name.
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Enum
Imports WeldeMex.Aceit.Util.Xml

Public Interface IFields

#Region " PROPERTIES "

  Default Property Item(ByVal fieldId As FieldIdEnum) As String

  ReadOnly Property Values() As ICollection

#End Region

End Interface

Public Class FieldCollection
  Inherits GenericDictionary(Of FieldIdEnum, String)

#Region " CONSTRUCTORS "

  Public Sub New()
    MyBase.New()
  End Sub

#End Region

#Region " PROPERTIES "

  Default Public Overloads Property Value(ByVal fieldId As FieldIdEnum) As String
    Get
      Return MyBase.Item(fieldId)
    End Get
    Set(ByVal value As String)
      MyBase.Item(fieldId) = value
    End Set
  End Property

#End Region

#Region " METHODS "

  Public Overrides Sub Add(ByVal fieldId As FieldIdEnum, ByVal value As String)
    MyBase.Add(fieldId, value)
  End Sub

  Public Overrides Function Remove(ByVal fieldId As FieldIdEnum) As String
    Return MyBase.Remove(fieldId)
  End Function

#End Region

#Region " XML SERIALIZATION "

  ''' <summary>
  ''' Each stored field becomes one attribute, named by its enum member's ToString and holding that
  ''' field's text.
  ''' </summary>
  Public Function GetAttributes() As AttributesCollection
    Dim attributes As New AttributesCollection

    For Each fieldId As FieldIdEnum In MyBase.Keys
      attributes(fieldId.ToString) = MyBase.Item(fieldId)
    Next

    Return attributes
  End Function

  ''' <summary>
  ''' Walks every name of FieldIdEnum and adds a field for each name that has an attribute. Names
  ''' that parse to the enum's default value are skipped. Entries are added rather than replaced,
  ''' and the collection is not cleared first.
  ''' </summary>
  Public Sub SetAttributes(ByVal attributes As Util.Xml.AttributesCollection)
    For Each fieldName As String In System.Enum.GetNames(GetType(FieldIdEnum))
      Dim fieldId As FieldIdEnum = ParseEnum(Of FieldIdEnum)(fieldName, CType(Nothing, FieldIdEnum))
      If fieldId <> Nothing AndAlso attributes(fieldName) IsNot Nothing Then
        MyBase.Add(fieldId, CStr(attributes(fieldName)))
      End If
    Next
  End Sub

#End Region

End Class
