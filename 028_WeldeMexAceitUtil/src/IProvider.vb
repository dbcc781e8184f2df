''' <summary>
''' Minimal provider contract exposing only a read-only Name string.
''' </summary>
Public Interface IProvider

  ReadOnly Property Name() As String

End Interface
