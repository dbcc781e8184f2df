' A three-way comparison outcome whose values -1, 0 and 1 mirror a compare result's sign.
Namespace Filtering
  Public Enum ComparativeRelationshipEnum
    EqualTo = 0
    LessThan = -1
    GreaterThan = 1
  End Enum
End Namespace
