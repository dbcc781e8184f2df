' RTF vertical alignment; zero means none, followed by top, center and bottom.
Namespace Rtf
  Public Enum VerticalAlignmentEnum
    rtfVAlignNone = 0
    rtfVAlignTop = 1
    rtfVAlignCenter = 2
    rtfVAlignBottom = 3
  End Enum
End Namespace
