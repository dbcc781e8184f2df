' Holds the CER collection of one methodology library and converts it to and from signed XML.
' SetXml rebuilds the collection from a methodology document and attaches any signature, and
' GetUnsignedXml writes it back and resets the aggregates tracker. Change state combines that
' tracker with a forced flag set by Copy. Reading Cers first resolves the source, and
' OnLoadingSource makes that resolve deep every time. Option Compare Text makes each element-name
' test here case-insensitive.
Option Compare Text
Imports System
Imports System.Xml
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Workspace


Namespace Methodology
Partial Public Class MethodologyFile
	Inherits SignedXmlDataObjectBase

	' *********************************************************************************
	' Fields
	' *********************************************************************************
	Private mLibrary As Library
	Private mAggregatesTracker As AggregatesTracker
	''' <summary>
	''' Set by Copy so that a copied file reports IsModified even when its items are unchanged;
	''' nothing shown here clears it.
	''' </summary>
	Private mForceModified As Boolean


	' *********************************************************************************
	' Constructors
	' *********************************************************************************
	Public Sub New(ByVal MethodologyFile As MethodologyFile)
		Me.New(MethodologyFile, Nothing)
	End Sub


	' *********************************************************************************
	' Properties
	' *********************************************************************************
	Public ReadOnly Property Library As Library
		Get
			Return mLibrary
		End Get
	End Property

	Public ReadOnly Property Cers As CerCollection
		Get
			' Loads the backing source first, so the collection is filled on first read.
			Me.LoadSource()
			Return mCers
		End Get
	End Property

	Public Overrides ReadOnly Property IsModified As Boolean
		Get
			If Not mForceModified AndAlso _
				Not mAggregatesTracker.HasModifiedItems Then Return False
			Return True
		End Get
	End Property

	Protected Overrides ReadOnly Property AggregatesTracker As AggregatesTracker
		Get
			Return mAggregatesTracker
		End Get
	End Property


	' *********************************************************************************
	' Methods
	' *********************************************************************************
	Public Overrides Sub SetXml(ByVal xmlString As String)
		' Tracking is suspended so that building items from XML is not counted as a change. The
		' Finally block resumes it even when parsing throws.
		Me.SuspendModificationTracking()

		' Existing CERs are dropped, so SetXml replaces rather than merges.
		Me.Clear()

		' Loop across the xml
		Dim reader As New ElementReader(xmlString)

		Try
			Do While reader.Read()
				If reader.CurrentElement = "cer-item" AndAlso _
				reader.ParentElement = "cers" Then
					Me.mCers.Add(New Cer(Me.mLibrary, reader.ReadOuterXml()))

				ElseIf reader.CurrentElement = "cer-group" AndAlso _
				reader.ParentElement = "cers" Then
					Me.mCers.Add(New CerGroup(Me.mLibrary, reader.ReadOuterXml()))

				ElseIf reader.CurrentElement = "Signature" AndAlso _
				reader.ParentElement = "methodology" Then
					' The whole document string is handed over. The following ReadOuterXml then
					' consumes the Signature subtree so the loop never visits its children.
					Me.AttachSignature(xmlString)

					' Skip to the end of the element
					Call reader.ReadOuterXml()

				End If
			Loop

		Finally
			If reader IsNot Nothing Then reader.Dispose()
			Me.ResumeModificationTracking()
		End Try
	End Sub

	Public NotOverridable Overrides Function GetUnsignedXml() As String
		Dim stringWriter As New System.IO.StringWriter()
		Dim writer As New XmlTextWriter(stringWriter)
		writer.Formatting = Formatting.Indented

		' Write out the prologue
		writer.WriteRaw("<?xml version=""1.0""?>")
		writer.WriteStartElement("methodology")

		' An empty or absent collection writes no cers element, leaving the root empty.
		If Me.mCers IsNot Nothing AndAlso Me.mCers.Count > 0 Then
			writer.WriteStartElement("cers")
			For Each cerItem As CerBase In Me.mCers
				Dim xmlString As String = cerItem.GetXml()
				If xmlString IsNot Nothing AndAlso _
				xmlString.Length > 0 Then writer.WriteRaw(ControlChars.CrLf & xmlString & ControlChars.CrLf)
			Next
			writer.WriteEndElement()
		End If

		writer.WriteEndElement()

		' Serialising clears the tracker, so afterwards IsModified depends only on mForceModified
		' and later edits.
		Me.mAggregatesTracker.Reset()

		Return stringWriter.ToString()
	End Function

	Public Function Clone(ByVal library As Library) As MethodologyFile
		Return New MethodologyFile(Me, library)
	End Function

	Public Overloads Sub Copy(ByVal methodologyFile As MethodologyFile)
		If methodologyFile Is Nothing Then Exit Sub

		' Resolve the source	
		methodologyFile.LoadSource()

		Me.SetXml(methodologyFile.GetXml())
		Me.mForceModified = True
	End Sub

	Protected Overrides Function OnLoadingSource(ByVal reloading As Boolean, ByVal deep As Boolean) As Boolean
		' Force a deep resolve
		Return MyBase.OnLoadingSource(reloading, True)
	End Function
	
	Private Sub Clear()
		mCers.Clear()
	End Sub

End Class
End Namespace
