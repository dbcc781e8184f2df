Namespace Progress
  ''' <summary>
  ''' Combinable flags: Status Or Cancel = 3, and 0 means no features.
  ''' </summary>
  <Flags()> Public Enum ProgressFeaturesFlags
    Status = 1
    Cancel = 2
  End Enum
End Namespace
