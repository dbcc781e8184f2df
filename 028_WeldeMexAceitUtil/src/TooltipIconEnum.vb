''' <summary>
''' Tooltip icon choice: None, Info, Warning and Error, numbered zero to three.
''' </summary>
Public Enum TooltipIconEnum
  None = 0
  Info = 1
  Warning = 2
  [Error] = 3
End Enum
