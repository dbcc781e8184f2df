' Adds an IsModified flag to the inherited Modified event contract.
Namespace Events
  Public Interface IModificationSemantics
    Inherits IModificationEvents

    ReadOnly Property IsModified() As Boolean

  End Interface
End Namespace
