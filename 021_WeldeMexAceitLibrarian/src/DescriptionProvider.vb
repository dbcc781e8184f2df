' Supplies the value a description filter compares: the Value of an IDescription item, a string
' item as it is, and Nothing for any other item or for Nothing.
Option Explicit On
Option Strict On

Imports WeldeMex.Aceit.Util.Filtering

Public Class DescriptionProvider
  Implements IItemValueProvider

#Region " PROPERTIES "

#End Region

#Region " METHODS "

#End Region

#Region " IITEMVALUEPROVIDER "

  Public Function GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
    If TypeOf item Is IDescription Then
      Return DirectCast(item, IDescription).Value
    ElseIf TypeOf item Is String Then
      Return item
    End If
  End Function

#End Region

End Class
