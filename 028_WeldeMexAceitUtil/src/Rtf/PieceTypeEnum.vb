' Kinds of RTF pieces: text, code, level start, level end and document end.
Namespace Rtf
  Public Enum PieceTypeEnum
    rtfTypeText = 0
    rtfTypeCode = 1
    rtfTypeStartOfLevel = 2
    rtfTypeEndOfLevel = 3
    rtfTypeEndOfDocument = 4
  End Enum
End Namespace
