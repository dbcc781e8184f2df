' Extracts a table name for filtering and grouping: an IInflationTableName yields its Value, a
' String yields itself, and anything else yields Nothing.
Imports WeldeMex.Aceit.Util

Namespace Inflation

  Public Class InflationTableNameProvider
    Implements Util.Filtering.IItemValueProvider


    Public Function GetValue(ByVal item As Object) As Object Implements Util.Filtering.IItemValueProvider.GetValue
      If TypeOf item Is IInflationTableName Then
        Return CType(item, IInflationTableName).Value
      ElseIf TypeOf item Is String Then
        Return item
      Else
        Return Nothing
      End If
    End Function

  End Class

End Namespace
