Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Events

Namespace Inflation
	''' <summary>How a discount table is made: in a collection, from its XML or as a copy.</summary>
	Partial Public Class DiscountTable

		''' <summary>
		''' Each other constructor chains here first, so the rates collection and both trackers
		''' exist before SetXml or Copy fills the table. The aggregates tracker is given
		''' mDiscountRates along with OnModified, so the table's rates are tracked as well as its
		''' own properties.
		''' </summary>
		Public Sub New(ByVal collection As GenericCollection(Of DiscountTable))
			MyBase.New(collection)
			mDiscountRates = New DiscountRatesCollection()
			mPropertiesTracker = New PropertiesTracker(Me, AddressOf OnModified)
			mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mDiscountRates)
		End Sub

		Public Sub New(ByVal collection As GenericCollection(Of DiscountTable), ByVal xmlString As String)
			Me.New(collection)
			SetXml(xmlString)
		End Sub

		Public Sub New(ByVal collection As GenericCollection(Of DiscountTable), ByVal discountTable As DiscountTable)
			Me.New(collection)
			Copy(discountTable)
		End Sub

	End Class
End Namespace
