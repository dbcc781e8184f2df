' Holds one year's table of discount rates, loaded from and saved to a discount-table XML element
' that may carry a signature. SetXml clears the table and refills it from XML with modification
' tracking suspended. GetUnsignedXml writes the same elements back without the signature, so the
' two form a round trip. A properties tracker follows EffectiveYear and Revision and an aggregates
' tracker follows items, and together they drive IsModified, which in turn gates the signature
' check in IsSigned. The shared Find helpers locate a table by effective year, and Display shows
' the rates in a modal grid titled from the owning set.
Option Compare Text

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Xml

Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Forms
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Workspace

Namespace Inflation
<Guid("3F5973A5-69B5-4F03-A29F-52EEAAC31387")> _
<ComVisible(True)> _
Partial Public Class DiscountTable
	Inherits InflationData
	Implements IRevision
	Implements IDiscountTable

	''' <summary>
	''' Reads effective-year from the attributes, defaulting to 0 when it is absent, and defers to
	''' the year overload.
	''' </summary>
	Shared Overloads Function Find(ByVal discountTables As ICollection, ByVal attributes As AttributesCollection) As DiscountTable
		Return Find(discountTables, attributes("effective-year", CShort(0), Short.MinValue, Short.MaxValue))
	End Function

	''' <summary>
	''' Returns the first table in enumeration order whose EffectiveYear equals year, or Nothing
	''' when the collection is Nothing or no table matches.
	''' </summary>
	Shared Overloads Function Find(ByVal discountTables As ICollection, ByVal year As Short) As DiscountTable
		If (discountTables) IsNot Nothing Then
			For Each dt As DiscountTable In discountTables
				If dt.EffectiveYear = year Then
					Return dt
				End If
			Next
		End If
	End Function

#Region " Table "

	Public Property EffectiveYear() As Short
		Get
			Return mEffectiveYear
		End Get
		Set(ByVal value As Short)
			mPropertiesTracker.SetValue(mEffectiveYear, value)
		End Set
	End Property
	Private mEffectiveYear As Short

	Property Revision() As Date Implements IDiscountTable.Revision, IRevision.Value
		Get
			Return mRevision
		End Get
		Set(ByVal value As Date)
			mPropertiesTracker.SetValue(mRevision, value)
		End Set
	End Property
	Private mRevision As Date

	Public ReadOnly Property DiscountRates() As DiscountRatesCollection
		Get
			Return mDiscountRates
		End Get
	End Property
	Private mDiscountRates As DiscountRatesCollection

	''' <summary>
	''' True when EffectiveYear or Revision has changed through its setter, or when the aggregates
	''' tracker reports any modified item.
	''' </summary>
	Public Overrides ReadOnly Property IsModified() As Boolean
		Get
			Return mPropertiesTracker.HasModifiedValues OrElse mAggregatesTracker.HasModifiedItems
		End Get
	End Property

	''' <summary>
	''' Checks the signature only when the table is unmodified; a modified table, or one with no
	''' signature, yields the default False.
	''' </summary>
	Public ReadOnly Property IsSigned() As Boolean
		Get
			If Not (Me.IsModified) Then
				' Verify signature
				Dim sig As SignatureBase = Me.Signature
				If (sig IsNot Nothing) Then
					Return sig.Verify(AceitLibrarian.SignatureVerificationKey)
				End If
			End If
		End Get
	End Property

#End Region
#Region " Collection "

	Public Overrides Property Collection() As ICollection
		Get
			Return mCollection
		End Get
		Set(ByVal value As ICollection)
			' Assignments of any other collection type are ignored and the previous value stays;
			' DiscountTableCollection qualifies because it derives from GenericCollection(Of
			' DiscountTable).
			If TypeOf value Is GenericCollection(Of DiscountTable) Then
				mCollection = DirectCast(value, GenericCollection(Of DiscountTable))
			End If
		End Set
	End Property
	Private mCollection As GenericCollection(Of DiscountTable)

	''' <summary>
	''' Returns the containing collection's owner cast to T, or the default of T when the table has
	''' no collection or the owner is another type; Display uses it to find the owning DiscountSet.
	''' </summary>
	Public Function GetOwner(Of T)() As T
		If (mCollection IsNot Nothing) Then
			Dim owner As Object = mCollection.Owner
			' Return the generic type if we can cast it, otherwise return Nothing
			If (TypeOf owner Is T) Then Return DirectCast(owner, T)
		End If
	End Function

#End Region
#Region " LoadSource "

	Protected Overrides Function OnLoadingSource(ByVal reloading As Boolean, ByVal deep As Boolean) As Boolean
		' Always asks the base class for a deep load, whatever value of deep the caller passed.
		Return MyBase.OnLoadingSource(reloading, True)
	End Function

#End Region
#Region " From/To Xml "

	Public Overrides Sub SetXml(ByVal xmlString As String)
		' Tracking is suspended so that loading values does not mark the table modified, and Clear
		' empties old content so parsed entries are not appended to it.
		MyBase.SuspendModificationTracking()
		Clear()

		Dim reader As New ElementReader(xmlString)
		Try
			With reader
				Do While (.Read)
					' Option Compare Text makes these element-name tests case-insensitive; a
					' top-level discount-table supplies the table's own attributes, and its direct
					' discount-rates children become rate entries.
					If (.CurrentElement = "discount-table") AndAlso (.ParentElement = String.Empty) Then
						SetAttributes(.GetAttributes)
					ElseIf (.CurrentElement = "discount-rates") AndAlso (.ParentElement = "discount-table") Then
						mDiscountRates.Add(New DiscountRates(.GetAttributes))
					ElseIf (.CurrentElement = "Signature") AndAlso (.ParentElement = "discount-table") Then
						' The whole XML string goes to the base class for the signature, and
						' ReadOuterXml then takes in the Signature element so the loop carries on
						' after it.
						MyBase.AttachSignature(xmlString)
						.ReadOuterXml()
					End If
				Loop
			End With
		Finally
			If (reader IsNot Nothing) Then reader.Dispose()
			' Runs in Finally so tracking resumes even if parsing throws partway, which would
			' leave a partly filled table.
			MyBase.ResumeModificationTracking()
		End Try
	End Sub

	''' <summary>
	''' Emits the discount-table element with its attributes and one discount-rates child per entry,
	''' matching what SetXml reads, but never a Signature element.
	''' </summary>
	Public Overrides Function GetUnsignedXml() As String
		Dim sw As New System.IO.StringWriter()
		Dim writer As New System.Xml.XmlTextWriter(sw)
		With writer
			.Formatting = Formatting.Indented

			.WriteStartElement("discount-table")
			Dim attributes As AttributesCollection = Me.GetAttributes
			attributes.Write(writer)

			' Write discount rates
			If (mDiscountRates IsNot Nothing) AndAlso (mDiscountRates.Count > 0) Then
				For Each rates As DiscountRates In mDiscountRates
					.WriteStartElement("discount-rates")
					attributes = rates.GetAttributes
					attributes.Write(writer)
					.WriteEndElement()
				Next
			End If
			.WriteEndElement()
		End With
		Return sw.ToString
	End Function

#End Region
#Region " BeginUpdate/EndUpdate "

	Public Overrides Sub BeginUpdate()
		MyBase.BeginUpdate()
	End Sub

	Public Overrides Sub EndUpdate()
		MyBase.EndUpdate()
	End Sub

#End Region
#Region " Display "

	Public Function Display() As Boolean
		' Format up the discount rates data for display
		Dim displayRates As New Util.Matrix(Of String)
		' One header column plus one column per rate entry; rows are one header plus one per
		' DiscountRateEnum value, so two enum values and three entries give 3 rows by 4 columns.
		displayRates.ColumnCount = 1 + mDiscountRates.Count
		' Get the display rates from the enum
		Dim discountRateEnumValues() As DiscountRateEnum = Util.Enum.GetValues(Of DiscountRateEnum)()
		displayRates.RowCount = 1 + discountRateEnumValues.Length

		' Headers
		Dim j2 As Integer = 0
		Dim i As Integer = 0
		displayRates.Value(j2, i) = "Years"
		For Each rate As DiscountRateEnum In discountRateEnumValues
			j2 += 1
			displayRates.Value(j2, i) = rate.ToString ' "Real", "Nominal"
		Next
		' Each entry fills the next column: a label such as "5-Year" in the header row, then one
		' formatted rate per enum value down the rows, in the same order as the header column.
		For Each drs As DiscountRates In mDiscountRates
			j2 = 0
			i += 1
			displayRates.Value(j2, i) = String.Format("{0}-Year", drs.Years)
			For Each rate As DiscountRateEnum In discountRateEnumValues
				j2 += 1
				displayRates.Value(j2, i) = Util.Convert.ToString(drs.Rate(rate))
			Next
		Next

		' Create table title (e.g., 2007 Discount Rates for OMB Circular A-94)
		Dim description As String = String.Empty
		description = "OMB Circular A-94"
		' The title keeps the OMB Circular A-94 text unless the table belongs to a DiscountSet,
		' whose name replaces it.
		Dim myDiscountSet As DiscountSet = Me.GetOwner(Of DiscountSet)()
		If (myDiscountSet IsNot Nothing) Then description = myDiscountSet.Name

		' The placeholders are in reverse order, so year 2007 in a set named X gives "2007
		' Discount Rates for X".
		Dim title As String = String.Format("{1} Discount Rates for {0}", description, EffectiveYear)

		Dim notes As String = _
		"Nominal Discount Rates: A forecast of nominal or market interest rates for calendar year {0} based on the economic assumptions for the {1} Budget. These nominal rates are to be used for discounting nominal flows, which are often encountered in lease-purchase analysis." & vbNewLine & vbNewLine & _
		"Real Discount Rates: A forecast of real interest rates from which the inflation premium has been removed and based on the economic assumptions from the {1} Budget. These real rates are to be used for discounting constant-dollar flows, as is often required in cost-effectiveness analysis." & vbNewLine & vbNewLine & _
		"Analyses of programs with terms different from those presented above may use a linear interpolation. For example, a four-year project can be evaluated with a rate equal to the average of the three-year and five-year rates. Programs with durations longer than 30 years may use the 30-year interest rate."

		' The notes use EffectiveYear as the calendar year and the next year as the Budget year,
		' so 2007 gives calendar year 2007 and the 2008 Budget; the first row and first column are
		' drawn as headers.
		With New MatrixForm(Of String)(New Size(800, 300), title, displayRates, String.Format(notes, EffectiveYear, EffectiveYear + 1))
			.HeaderColumnCount = 1
			.HeaderRowCount = 1
			.ShowDialog()
		End With

		Return True
	End Function

#End Region
#Region " Copy "

	Public Sub Copy(ByVal discountTable As DiscountTable)
		If (discountTable IsNot Nothing) Then
			' The source table is deep-loaded first so that its XML holds all its rates; SetXml
			' then clears this table and reloads it from that XML.
			discountTable.LoadSource(False, True)
			SetXml(discountTable.GetXml)
		End If
	End Sub

#End Region
#Region "  Clone  "

	Public Overrides Function Clone() As InflationData
		Return New DiscountTable(Nothing, Me)
	End Function

#End Region
#Region " Protected Methods "

	Protected Overrides ReadOnly Property PropertiesTracker() As PropertiesTracker
		Get
			Return mPropertiesTracker
		End Get
	End Property
	Protected Overrides ReadOnly Property AggregatesTracker() As AggregatesTracker
		Get
			Return mAggregatesTracker
		End Get
	End Property

	Private mPropertiesTracker As PropertiesTracker
	Private mAggregatesTracker As AggregatesTracker

#End Region
	Private Function GetAttributes() As AttributesCollection
		Dim attributes As New AttributesCollection
		' Effective-year is always written, but revision only once it has been set, because
		' SetAttributes restores a missing revision as Date.MinValue.
		attributes.Set("effective-year", mEffectiveYear, False, Short.MinValue, Short.MaxValue)

		If (mRevision <> Date.MinValue) Then attributes.Set("revision", mRevision, True)
		Return attributes
	End Function

	Private Sub SetAttributes(ByVal attributes As AttributesCollection)
		' Assigns the fields directly and bypasses the tracker; missing attributes fall back to 0
		' and Date.MinValue.
		mEffectiveYear = attributes("effective-year", CShort(0), Short.MinValue, Short.MaxValue)
		mRevision = attributes("revision", Date.MinValue)
	End Sub

	''' <summary>
	''' Resets to the same defaults that SetAttributes uses for missing attributes, and empties the
	''' rate entries.
	''' </summary>
	Private Sub Clear()
		mEffectiveYear = 0
		mRevision = Date.MinValue
		mDiscountRates.Clear()
	End Sub
End Class
End Namespace
