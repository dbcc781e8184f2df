''' <summary>
''' Lists checksum schemes that a PacketTag records in its scheme field.
''' </summary>
Public Enum CheckSumSchemeEnum
    ThirtyTwoBitCRC
End Enum
