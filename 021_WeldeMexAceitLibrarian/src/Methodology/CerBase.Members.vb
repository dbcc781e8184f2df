Namespace Methodology
    ''' <summary>What each kind of CER item (a CER, a group) supplies for itself.</summary>
    Partial Public MustInherit Class CerBase

        ''' <summary>The subject keywords of the item.</summary>
        Public MustOverride ReadOnly Property Values() As System.Collections.Specialized.StringCollection Implements Wbs.ISubjectKeywords.Values

        Public MustOverride ReadOnly Property PhaseCodes() As System.Collections.Specialized.StringCollection Implements Wbs.IPhaseCodes.Values

        Public MustOverride Function GetXml() As String

        Public MustOverride Sub SetXml(ByVal xmlString As String)

    End Class
End Namespace
