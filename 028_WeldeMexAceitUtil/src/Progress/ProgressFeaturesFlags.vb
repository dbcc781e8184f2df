Namespace Progress
  ''' <summary>
  ''' Combinable flags: Status Or Cancel = 3, and 0 means no features.
  ''' </summary>
  <Flags()> Public Enum ProgressFeaturesFlags
    Status = 1
    Cancel = 2
    ''' <summary>The names Librarian uses: status and cancel button together, and the bar every progress form shows.</summary>
    StatusAndCancelBtn = Status Or Cancel
    ProgressBar = 0
  End Enum
End Namespace
