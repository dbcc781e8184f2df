''' <summary>
''' Matrix dimension selector whose values are not zero-based: Row is 1, Column is 2.
''' </summary>
Public Enum MatrixItemEnum
  Row = 1
  Column = 2
End Enum
