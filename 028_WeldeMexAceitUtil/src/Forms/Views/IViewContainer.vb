' Contract for a host of views that mirrors common control members such as Controls, Anchor, Text,
' Enabled and Visible, and can have an Owner of the same kind.
Namespace Forms.Views
  Public Interface IViewContainer

    Property Owner() As IViewContainer

    ReadOnly Property Views() As ViewCollection

    Property ToolTipProvider() As ToolTip

    ReadOnly Property Controls() As Control.ControlCollection

    Property Anchor() As AnchorStyles

    Property Text() As String

    Property Enabled() As Boolean

    Property Visible() As Boolean

    Function GetWorkingArea() As Rectangle

    Function Activate() As Boolean

  End Interface
End Namespace
