' A text filter node whose candidate values for an item are that item's phase codes. It gets those
' values from one PhaseCodesProvider shared by every instance of the filter.
Option Explicit On
Option Strict On
Option Compare Text

Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Filtering

Namespace Wbs
    <ComVisible(True)> _
    <Guid("A4F868F2-1A4C-4E29-9F95-CC8665379E29")> _
    Public Class PhaseCodesFilter
        Inherits TextFilterNode
        Implements IItemValuesProvider

        ''' <summary>
        ''' The provider has no fields, so every filter gets the same results from this single
        ''' shared instance.
        ''' </summary>
        Private Shared sValueProvider As New PhaseCodesProvider()

        Public Sub New()
            MyBase.new()
        End Sub

        Public Sub New(text As String)
            MyBase.new(text)
        End Sub

        Public Sub New(text As String, textualRelationship As TextualRelationshipEnum, caseInsensitive As Boolean)
            MyBase.new(text, textualRelationship, caseInsensitive)
        End Sub

        Public Sub New(text As String, textualRelationship As TextualRelationshipEnum, caseInsensitive As Boolean, invert As Boolean)
            MyBase.new(text, textualRelationship, caseInsensitive, invert)
        End Sub

        ''' <summary>
        ''' Implemented privately, so it can only be reached through IItemValuesProvider. Items
        ''' without phase codes yield Nothing.
        ''' </summary>
        Private Function GetValues(item As Object) As System.Collections.ICollection Implements IItemValuesProvider.GetValues
            Return sValueProvider.GetValues(item)
        End Function
    End Class
End Namespace
