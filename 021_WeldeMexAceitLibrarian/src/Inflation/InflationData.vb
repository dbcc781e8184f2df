' Abstract base for signed inflation data objects, each tied to a containing collection through
' the Collection property that both constructors set and that subclasses implement.
Namespace Inflation
Public MustInherit Class InflationData
	Inherits WeldeMex.Aceit.Workspace.SignedXmlDataObjectBase

	Public MustOverride Function Clone() As InflationData

#Region " Collection "

	Public Sub New(ByVal collection As ICollection)
		Me.Collection = collection
	End Sub

	Public Sub New(ByVal collection As ICollection, ByVal source As Workspace.SourceBase)
		MyBase.New(source)
		Me.Collection = collection
	End Sub

	Public MustOverride Property Collection() As ICollection

#End Region
End Class
End Namespace
