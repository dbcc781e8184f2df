' Names the two LED colors, Green at zero and Red at one.
Namespace Forms
  Public Enum LedColorEnum
    Green = 0
    Red = 1
  End Enum
End Namespace
