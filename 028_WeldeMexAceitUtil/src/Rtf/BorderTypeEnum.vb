' RTF border styles, where rtfBorderNotSet at zero is distinct from an explicit rtfBorderNone.
Namespace Rtf
  Public Enum BorderTypeEnum
    rtfBorderNotSet = 0
    rtfBorderNone = 1
    rtfBorderSingle = 2
    rtfBorderDouble = 3
    rtfBorderThick = 4
  End Enum
End Namespace
