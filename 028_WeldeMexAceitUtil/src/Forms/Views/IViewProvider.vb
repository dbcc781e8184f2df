' A named provider that lists its views and has update and commit steps.
Namespace Forms.Views
  Public Interface IViewProvider
    Inherits IProvider

    Function GetViews() As ICollection

    Sub UpdateViews()

    Sub CommitViews()

  End Interface
End Namespace
