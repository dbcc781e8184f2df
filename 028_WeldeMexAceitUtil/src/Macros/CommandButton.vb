' Holds the definition of one macro button: its caption, the action name it triggers, and display
' options such as grouping, icon, size and tooltip. The constructor copies each argument into the
' public field of the same name; optional values default to zero, False or an empty string, except
' Enabled, which defaults to True.
Option Compare Text

Namespace Macros
  Public Class CommandButton
    Public Caption As String
    Public Action As String
    Public Mask As Integer
    Public BeginMenuGroup As Boolean
    Public BeginRibbonGroup As Boolean
    Public FaceId As Integer
    Public Enabled As Boolean
    Public Image As Object
    Public IsLarge As Boolean
    Public ToolTip As String
    Public AlternateText As String

    Public Sub New(ByVal caption As String, ByVal action As String, _
      Optional ByVal mask As Integer = 0, _
      Optional ByVal beginMenuGroup As Boolean = False, _
      Optional ByVal faceId As Integer = 0, _
      Optional ByVal enabled As Boolean = True, _
      Optional ByVal beginRibbonGroup As Boolean = False, _
      Optional ByVal image As Object = Nothing, _
      Optional ByVal isLarge As Boolean = False, _
      Optional ByVal toolTip As String = "", _
      Optional ByVal alternateText As String = "")
      Me.Caption = caption
      Me.Action = action
      Me.Mask = mask
      Me.BeginMenuGroup = beginMenuGroup
      Me.BeginRibbonGroup = beginRibbonGroup
      Me.FaceId = faceId
      Me.Enabled = enabled
      Me.Image = image
      Me.IsLarge = isLarge
      Me.ToolTip = toolTip
      Me.AlternateText = alternateText
    End Sub
  End Class
End Namespace
