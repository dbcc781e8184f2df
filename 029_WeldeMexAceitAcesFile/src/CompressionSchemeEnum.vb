''' <summary>
''' Lists compression schemes a PacketTag records; Standard is the tag's default.
''' </summary>
Public Enum CompressionSchemeEnum
    NoCompression
    Standard
End Enum
