' Numbers error severities: Unexpected 0, Critical 1, Warning 2, Information 3.
Namespace Exceptions
  Public Enum ErrorSeverityEnum
    Unexpected = 0
    Critical = 1
    Warning = 2
    Information = 3
  End Enum
End Namespace
