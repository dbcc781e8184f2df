' RTF section kinds, numbered from one: text, table and raw RTF.
Namespace Rtf
  Public Enum SectionTypeEnum
    rtfSecTypeText = 1
    rtfSecTypeTable = 2
    rtfSecTypeRawRTF = 3
  End Enum
End Namespace
