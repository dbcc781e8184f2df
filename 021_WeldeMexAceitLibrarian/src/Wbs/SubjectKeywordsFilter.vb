' A text filter node that matches against an item's subject keywords. It draws those keywords from
' a single SubjectKeywordsProvider shared across all instances of the filter.
Option Explicit On
Option Strict On
Option Compare Text

Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Filtering

Namespace Wbs
    <ComVisible(True)> _
    <Guid("CEB91F9B-E957-4847-B32E-58230DE9BDB7")> _
    Public Class SubjectKeywordsFilter
        Inherits TextFilterNode
        Implements IItemValuesProvider

        ''' <summary>
        ''' The provider holds no fields, so one shared instance gives every filter identical
        ''' results.
        ''' </summary>
        Private Shared sValueProvider As New SubjectKeywordsProvider()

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
        ''' Private implementation, reachable only through the IItemValuesProvider interface. Items
        ''' that carry no subject keywords produce Nothing.
        ''' </summary>
        Private Function GetValues(item As Object) As System.Collections.ICollection Implements IItemValuesProvider.GetValues
            Return sValueProvider.GetValues(item)
        End Function
    End Class
End Namespace
