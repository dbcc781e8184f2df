' Base for filter nodes: each subclass supplies Validate for a single item, and Filter applies it
' across a sequence to build a new list of the items that pass. The Invert flag is only stored
' here; each subclass decides how it affects its own Validate result.
Option Compare Text

Imports System.Runtime.InteropServices

Namespace Filtering
''' <summary>
''' Base class for all filter nodes.
''' </summary>
<ComVisible(True)> _
<Guid("C71561C3-5149-4A7A-A7F4-DADEE230A868")> _
Public MustInherit Class FilterNodeBase
    Implements IFilterNodeBase

    Private mInvert As Boolean

#Region " Constructor(s) "

    Public Sub New()
    End Sub

    Public Sub New(ByVal invert As Boolean)
        mInvert = invert
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Builds a fresh ArrayList that keeps the input order; a Nothing sequence yields an empty list
    ''' rather than Nothing.
    ''' </summary>
    Public Function Filter(ByVal items As IEnumerable) As IList Implements IFilterNodeBase.Filter
        Dim filteredItems As New ArrayList()

        If (items IsNot Nothing) Then
            For Each item In items
                If (Validate(item) = True) Then
                    filteredItems.Add(item)
                End If
            Next
        End If

        Return filteredItems
    End Function

    Public MustOverride Function Validate(ByVal item As Object) As Boolean Implements IFilterNodeBase.Validate

#End Region

#Region " Public Properties "

    Public Property Invert As Boolean Implements IFilterNodeBase.Invert
        Get
            Return mInvert
        End Get
        Set(ByVal value As Boolean)
            mInvert = value
        End Set
    End Property

#End Region

End Class
End Namespace
