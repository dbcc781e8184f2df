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
    ''' <summary>The names Librarian's converter uses for Initiating and Finished.</summary>
    Initiation = Initiating
    Completion = Finished
    ''' <summary>One more item of a counted task is done.</summary>
    Increment = 4
    ''' <summary>A nested task begins and ends (its own progress bar comes and goes).</summary>
    Register = 5
    Unregister = 6
  End Enum
End Namespace
