' RTF horizontal alignment; zero means none, followed by left, right and center.
Namespace Rtf
  Public Enum HorizontalAlignmentEnum
    rtfAlignNone = 0
    rtfAlignLeft = 1
    rtfAlignRight = 2
    rtfAlignCenter = 3
  End Enum
End Namespace
