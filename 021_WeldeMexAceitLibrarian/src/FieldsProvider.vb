' Reads field data from IFields items for filters. GetValue returns the text of the field chosen
' by FieldId, or the item itself when it is a string. GetValues returns the item's whole Values
' collection. Any other item, including Nothing, gives Nothing from both, and a string gives
' Nothing from GetValues.
Option Explicit On
Option Strict On

Imports System.Collections
Imports WeldeMex.Aceit.Util.Filtering

Public Class FieldsProvider
  Implements IItemValueProvider
  Implements IItemValuesProvider

#Region " FIELDS "

  ''' <summary>
  ''' Only GetValue uses it. It stays at the enum's default until it is set.
  ''' </summary>
  Private mFieldId As FieldIdEnum

#End Region

#Region " CONSTRUCTORS "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal fieldId As FieldIdEnum)
    MyBase.New()
    mFieldId = fieldId
  End Sub

#End Region

#Region " PROPERTIES "

  Public Property FieldId() As FieldIdEnum
    Get
      Return mFieldId
    End Get
    Set(ByVal Value As FieldIdEnum)
      mFieldId = Value
    End Set
  End Property

#End Region

#Region " METHODS "

#End Region

#Region " IITEMVALUEPROVIDER "

  Public Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
    If TypeOf item Is IFields Then
      Return DirectCast(item, IFields).Item(mFieldId)
    ElseIf TypeOf item Is String Then
      Return item
    End If
  End Function

#End Region

#Region " IITEMVALUESPROVIDER "

  Public Function GetValues(ByVal item As Object) As ICollection Implements IItemValuesProvider.GetValues
    If TypeOf item Is IFields Then
      Return DirectCast(item, IFields).Values
    End If
  End Function

#End Region

End Class
