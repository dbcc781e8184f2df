' One expansion record: ten string attributes plus the library and expansion set it came from,
' read from and written to a single expansion XML element. Public setters route through
' PropertiesTracker, whose modified values drive IsModified. Clear, SetAttributes and SetXml
' assign the fields directly, with SetXml doing so while tracking is suspended. The shared Find
' methods return the first record matching by description and, optionally, expansion id. Option
' Compare Text makes those tests and the element-name test case-insensitive.
Option Compare Text
Imports System
Imports System.Runtime.InteropServices
Imports System.Xml
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Events


Namespace Wbs
<ComVisible(true)> _
<Guid("28485E9A-EA35-4547-9F86-957E0C945160")> _
Public Class Expansion
	Inherits ModifiedObjectBase
	Implements IExpansion

	' **************************************************************************************
	' Methods
	' **************************************************************************************
	Public Shared Function Find(ByVal expansions As ICollection, ByVal description As String, ByVal expansionId As String) As Expansion
		' A null collection gives Nothing. For Each casts every element to Expansion, so a
		' collection holding another type throws InvalidCastException.
		If expansions Is Nothing Then Return Nothing

		For Each candidate As Expansion In expansions
			' Null entries are skipped. VB string equality treats Nothing like an empty string, so
			' searching for "" also matches a record whose Description is Nothing, and "Pump"
			' matches "PUMP".
			If candidate IsNot Nothing AndAlso _
				candidate.Description = description AndAlso _
				candidate.ExpansionId = expansionId Then Return candidate
		Next

		Return Nothing
	End Function

	Public Shared Function Find(ByVal expansions As ICollection, ByVal description As String) As Expansion
		If expansions Is Nothing Then Return Nothing

		For Each candidate As Expansion In expansions
			' Same first-match rule on description alone; the expansion id is ignored.
			If candidate.Description = description Then Return candidate
		Next

		Return Nothing
	End Function


	' **************************************************************************************
	' Fields
	' **************************************************************************************
	Private mLibrary As Library
	Private mExpansionSet As ExpansionSet
	Private mExpansionId As String
	Private mDescription As String
	Private mDefinitionKeyword As String
	Private mUniqueId As String
	Private mAppropriationId As String
	Private mWbsNumber As String
	Private mCesNumber As String
	Private mExecCode As String
	Private mSubjectKeyword As String
	Private mPhaseCode As String

	''' <summary>
	''' Created with this object and OnModified as callback, so property setters can report changes.
	''' As a field initializer, it exists before any constructor body runs.
	''' </summary>
	Private mPropertiesTracker As New PropertiesTracker(Me, AddressOf OnModified)


	' **************************************************************************************
	' Constructors
	' **************************************************************************************
	Public Sub New()
		MyBase.New()
	End Sub

	Public Sub New(ByVal attributes As AttributesCollection)
		' Fields are set directly from the attributes, with Library and ExpansionSet left as
		' Nothing.
		Me.SetAttributes(attributes)
	End Sub

	Public Sub New(ByVal library As Library, _
					ByVal xmlString As String)
		' Library is assigned before parsing and keeps its value, since SetXml does not touch it.
		Me.mLibrary = library
		Me.SetXml(xmlString)
	End Sub

	Public Sub New(ByVal expansionSet As ExpansionSet, _
					ByVal xmlString As String)
		' With a null set, both ExpansionSet and Library stay Nothing; otherwise the library is
		' taken from the set.
		If expansionSet IsNot Nothing Then
			Me.mExpansionSet = expansionSet
			Me.mLibrary = expansionSet.Library
		End If

		Me.SetXml(xmlString)
	End Sub


	' **************************************************************************************
	' Properties
	' **************************************************************************************
	Public ReadOnly Property Library As Library
		Get
			Return mLibrary
		End Get
	End Property
	
	Public ReadOnly Property ExpansionSet As ExpansionSet
		Get
			Return Me.mExpansionSet
		End Get
	End Property
	
	Public Property Description As String Implements IExpansion.Description
		Get
			Return Me.mDescription
		End Get
		Set
			' Each of the ten setters passes its backing field to SetValue, the same path for
			' every attribute.
			Me.mPropertiesTracker.SetValue(Me.mDescription, Value)
		End Set
	End Property

	Public Overrides ReadOnly Property IsModified As Boolean Implements IExpansion.IsModified
		Get
			' Only the tracker's state counts; no other flag feeds IsModified.
			Return Me.mPropertiesTracker.HasModifiedValues
		End Get
	End Property

	Public Property DefinitionKeyword As String Implements IExpansion.DefinitionKeyword
		Get
			Return Me.mDefinitionKeyword
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mDefinitionKeyword, Value)
		End Set
	End Property

	Public Property UniqueId As String Implements IExpansion.UniqueId
		Get
			Return Me.mUniqueId
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mUniqueId, Value)
		End Set
	End Property

	Public Property AppropriationId As String Implements IExpansion.AppropriationId
		Get
			Return Me.mAppropriationId
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mAppropriationId, Value)
		End Set
	End Property

	Public Property ExpansionId As String Implements IExpansion.ExpansionId
		Get
			Return Me.mExpansionId
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mExpansionId, Value)
		End Set
	End Property

	Public Property ExecCode As String Implements IExpansion.ExecCode
		Get
			Return Me.mExecCode
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mExecCode, Value)
		End Set
	End Property

	Public Property WbsNumber As String Implements IExpansion.WbsNumber
		Get
			Return Me.mWbsNumber
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mWbsNumber, Value)
		End Set
	End Property
	
	Public Property CesNumber As String Implements IExpansion.CesNumber
		Get
			Return Me.mCesNumber
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mCesNumber, Value)
		End Set
	End Property

	Public Property SubjectKeyword As String Implements IExpansion.SubjectKeyword
		Get
			Return Me.mSubjectKeyword
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mSubjectKeyword, Value)
		End Set
	End Property

	Public Property PhaseCode As String Implements IExpansion.PhaseCode
		Get
			Return Me.mPhaseCode
		End Get
		Set
			Me.mPropertiesTracker.SetValue(Me.mPhaseCode, Value)
		End Set
	End Property

	Protected Overrides ReadOnly Property PropertiesTracker As PropertiesTracker
		Get
			Return Me.mPropertiesTracker
		End Get
	End Property
	

	' *********************************************************************************
	' Methods
	' *********************************************************************************
	Public Function GetXml() As String
		Dim stringWriter As New System.IO.StringWriter()
		Dim writer As New XmlTextWriter(stringWriter)
		writer.Formatting = Formatting.Indented

		writer.WriteStartElement("expansion")

		' All ten attributes are written onto the one expansion element, in the order set by
		' GetAttributes.
		Dim attributes As AttributesCollection = Me.GetAttributes()
		attributes.Write(writer)

		writer.WriteEndElement()

		Return stringWriter.ToString()
	End Function

	Public Sub SetXml(ByVal xmlString As String)
		Me.SuspendModificationTracking()

		' Clearing first means XML with no top-level expansion element leaves every field Nothing.
		Me.Clear()

		Dim reader As New ElementReader(xmlString)

		Try
			Do While reader.Read()
				' Only an expansion element with no parent, the root, supplies attributes; nested
				' ones are ignored.
				If reader.CurrentElement = "expansion" AndAlso _
				reader.ParentElement = String.Empty Then
					Me.SetAttributes(reader.GetAttributes())

				End If
			Loop

		Finally
			If reader IsNot Nothing Then reader.Dispose()
			' Disposes the reader and resumes tracking even when parsing throws.
			Me.ResumeModificationTracking()
		End Try
	End Sub
	
	Public Sub Clear()
		' Fields are cleared directly, bypassing the tracker setters.
		Me.mExpansionId = Nothing
		Me.mDescription = Nothing
		Me.mDefinitionKeyword = Nothing
		Me.mUniqueId = Nothing

		Me.mAppropriationId = Nothing

		Me.mWbsNumber = Nothing
		Me.mCesNumber = Nothing

		Me.mExecCode = Nothing
		Me.mSubjectKeyword = Nothing
		Me.mPhaseCode = Nothing
	End Sub

	Private Function GetAttributes() As AttributesCollection
		' Each field maps to one hyphenated attribute name. SetAttributes reads the same ten
		' names, so both must change together when an attribute is added.
		Dim attributes As New AttributesCollection()

		' Name/value attributes
		attributes.Set("description", Me.mDescription, True)
		attributes.Set("expansion-id", Me.mExpansionId, True)
		attributes.Set("definition-keyword", Me.mDefinitionKeyword, True)
		attributes.Set("unique-id", Me.mUniqueId, True)

		attributes.Set("appropriation-id", Me.mAppropriationId, True)

		attributes.Set("wbs-number", Me.mWbsNumber, True)
		attributes.Set("ces-number", Me.mCesNumber, True)

		attributes.Set("exec-code", Me.mExecCode, True)
		attributes.Set("subject-keyword", Me.mSubjectKeyword, True)
		attributes.Set("phase-code", Me.mPhaseCode, True)

		Return attributes
	End Function

	Private Sub SetAttributes(ByVal attributes As AttributesCollection)
		' These names must match those written by GetAttributes for a round trip through GetXml
		' and SetXml to keep every value.
		Me.mExpansionId = attributes("expansion-id")
		Me.mDescription = attributes("description")
		Me.mDefinitionKeyword = attributes("definition-keyword")
		Me.mUniqueId = attributes("unique-id")

		Me.mAppropriationId = attributes("appropriation-id")

		Me.mWbsNumber = attributes("wbs-number")
		Me.mCesNumber = attributes("ces-number")

		Me.mExecCode = attributes("exec-code")
		Me.mSubjectKeyword = attributes("subject-keyword")
		Me.mPhaseCode = attributes("phase-code")
	End Sub

End Class
End Namespace
