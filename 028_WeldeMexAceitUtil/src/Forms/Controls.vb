Option Compare Text

Imports System.Windows.Forms

Namespace Forms
''' <summary>
'''  Class implements some nice additions to winforms controls.
''' </summary>
<Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Design", "CA1053:StaticHolderTypesShouldNotHaveDefaultConstructors")> _
Public Class Controls

#Region " Public Shared Methods "

    ''' <summary>
    '''  For some reason when a list view is populated from code the selected items do not
    '''  show as focused, so we need to fix that.
    ''' </summary>
    Public Shared Sub FixListViewFocus(ByRef listView As ListView)
        ' A Nothing list is ignored. Focus is set item by item, so with several selected items the
        ' last one set keeps it.
        If (listView IsNot Nothing) Then
            For Each item As ListViewItem In listView.SelectedItems
                item.Focused = True
            Next
        End If
    End Sub

#End Region

End Class
End Namespace
