''' <summary>
''' Lists encryption schemes a PacketTag records; NoEncryption is the tag's default.
''' </summary>
Public Enum EncryptionSchemeEnum
    NoEncryption
    DES
    RIJNDAEL
End Enum
