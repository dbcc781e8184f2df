' Base for option sets loaded and saved through Xml.IDbNode: subclasses name a Category and Group,
' Key joins them with a dot, and FindOptions picks an entry from a list by type, optionally also
' by Category and Group. LoadData and SaveData do nothing here, so overrides may call MyBase at
' any point.
Option Compare Text

Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.ComponentModel
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Xml

Namespace Settings

    Public MustInherit Class OptionsBase
        Inherits IndexedObjectBase
        Implements Xml.IDbNode

        Public MustOverride ReadOnly Property Category() As String
        Public MustOverride ReadOnly Property Group() As String

        ''' <summary>
        ''' NotOverridable, so every options object is keyed the same way, e.g. "Forms" and "Main"
        ''' give "Forms.Main".
        ''' </summary>
        Public NotOverridable Overrides ReadOnly Property Key() As String
            Get
                Return Category & "." & Group
            End Get
        End Property

        ''' <summary>
        ''' TypeOf matches subclasses of T too; the first match in list order wins and Nothing is
        ''' returned when none matches.
        ''' </summary>
        Public Shared Function FindOptions(Of T As OptionsBase)(ByVal list As System.Collections.Generic.IEnumerable(Of OptionsBase)) As T
            For Each options In list
                If TypeOf options Is T Then Return DirectCast(options, T)
            Next

            Return Nothing
        End Function

        Public Shared Function FindOptions(Of T As OptionsBase)(ByVal list As System.Collections.Generic.IEnumerable(Of OptionsBase), ByVal categoryName As String, ByVal groupName As String) As T
            For Each options In list
                ' Category and Group compare case-insensitively under Option Compare Text.
                If TypeOf options Is T AndAlso options.Category = categoryName AndAlso options.Group = groupName Then
                    Return DirectCast(options, T)
                End If
            Next

            Return Nothing
        End Function

        Protected Sub New()
            MyBase.New()
        End Sub

        Public Overridable Sub LoadData(ByVal source As Xml.XmlDatabaseElement) Implements Xml.IDbNode.LoadData

        End Sub

        Public Overridable Sub SaveData(ByVal destination As Xml.XmlDatabaseElement, ByVal o As Object) Implements Xml.IDbNode.SaveData

        End Sub
    End Class

End Namespace
