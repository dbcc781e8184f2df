' Legacy option identifiers; CustomSharedDb is the only member, at zero.
Namespace Legacy
  Public Enum OptionEnum
    CustomSharedDb = 0
  End Enum
End Namespace
