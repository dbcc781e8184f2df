Namespace Cryptography
  ''' <summary>
  ''' A means of proving who one is (such as a password), named for display.
  ''' </summary>
  Public Interface IAuthenticationPrimitive

    ReadOnly Property AlgorithmName(ByVal acronym As Boolean) As String

  End Interface
End Namespace
