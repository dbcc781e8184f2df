' Wizard navigation direction with sign values: Backward -1, None 0, Forward 1.
Namespace Forms.Wizard
  Public Enum WizardCardDirectionEnum
    Backward = -1
    None = 0
    Forward = 1
  End Enum
End Namespace
