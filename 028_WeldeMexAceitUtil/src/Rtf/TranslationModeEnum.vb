' RTF translation levels, zero to two: none, fonts only, or everything.
Namespace Rtf
  Public Enum TranslationModeEnum
    rtfTranslateNone = 0
    rtfTranslateFonts = 1
    rtfTranslateAll = 2
  End Enum
End Namespace
