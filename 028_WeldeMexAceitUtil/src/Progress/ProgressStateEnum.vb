Namespace Progress
  ''' <summary>
  ''' The default value 0 is Initiating.
  ''' </summary>
  Public Enum ProgressStateEnum
    Initiating = 0
    Status = 1
    Progression = 2
    ''' <summary>The name file sources use for Progression.</summary>
    Progressing = Progression
    Finished = 3
  End Enum
End Namespace
