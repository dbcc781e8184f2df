' Remoting transport choice: Tcp at zero, which is the enum's default value, or Http.
Namespace Remoting
  Public Enum ProtocolEnum
    Tcp = 0
    Http = 1
  End Enum
End Namespace
