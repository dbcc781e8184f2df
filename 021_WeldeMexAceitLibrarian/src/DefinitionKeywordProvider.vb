' Extracts the value to filter on. An IDefinitionKeyword item gives its Value, a string is
' returned unchanged, and anything else, including Nothing, gives Nothing.
Option Explicit On
Option Strict On

Imports WeldeMex.Aceit.Util.Filtering

Public Class DefinitionKeywordProvider
  Implements IItemValueProvider

#Region " FIELDS "

#End Region

#Region " PROPERTIES "

#End Region

#Region " METHODS "

#End Region

#Region " IITEMVALUEPROVIDER "

  Public Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
    If TypeOf item Is IDefinitionKeyword Then
      Return DirectCast(item, IDefinitionKeyword).Value
    ElseIf TypeOf item Is String Then
      Return item
    End If
  End Function

#End Region

End Class
