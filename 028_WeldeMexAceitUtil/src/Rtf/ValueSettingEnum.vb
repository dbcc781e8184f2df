' RTF three-state setting: not set -1, off 0, on 1.
Namespace Rtf
  Public Enum ValueSettingEnum
    rtfValueNotSet = -1
    rtfValueOff = 0
    rtfValueOn = 1
  End Enum
End Namespace
