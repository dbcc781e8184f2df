' COM-visible text filter node whose compared value comes from one shared DescriptionProvider. An
' IDescription item yields its Value, a string yields itself, and any other item yields Nothing.
' The text, relationship, case and invert settings go straight to TextFilterNode.
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Filtering

<ComVisible(True)> _
<Guid("BAAE17F5-A6FA-441E-A5AF-1B4F41A2CFEA")> _
Public Class DescriptionFilter
  Inherits TextFilterNode
  Implements IItemValueProvider

#Region " FIELDS "

  ''' <summary>
  ''' The provider has no fields, so one shared instance serves every filter.
  ''' </summary>
  Private Shared sValueProvider As New DescriptionProvider

#End Region

#Region " CONSTRUCTORS "

  Public Sub New()
    MyBase.New()
  End Sub

  Public Sub New(ByVal text As String)
    MyBase.New(text)
  End Sub

  Public Sub New(ByVal text As String, ByVal textualRelationship As TextualRelationshipEnum, ByVal caseInsensitive As Boolean)
    MyBase.New(text, textualRelationship, caseInsensitive)
  End Sub

  Public Sub New(ByVal text As String, ByVal textualRelationship As TextualRelationshipEnum, ByVal caseInsensitive As Boolean, ByVal invert As Boolean)
    MyBase.New(text, textualRelationship, caseInsensitive, invert)
  End Sub

#End Region

#Region " IITEMVALUEPROVIDER "

  Private Function IItemValueProvider_GetValue(ByVal item As Object) As Object Implements IItemValueProvider.GetValue
    Return sValueProvider.GetValue(item)
  End Function

#End Region

End Class
