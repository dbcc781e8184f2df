Option Compare Text
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Xml
Imports System.Xml.XPath
Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Xml

Namespace Methodology

''' <summary>
''' A CER with subject keywords, phase codes, custom fields and an equation. It is saved as one
''' "cer-item" element whose attributes hold all of its state.
''' </summary>
<ComVisible(True), _
 Guid("DFBA3F49-33F9-4DCA-9803-6935163DEF22")> _
Public Class Cer
	Inherits CerBase
	Implements IEquationString
	Implements IFields
	Implements ICer

	#Region "Constructors"

		''' <summary>
		''' Default constructor
		''' </summary>
		''' 		
		''' <remarks></remarks>
		Public Sub New()
			MyBase.New()

			' Field initializers have already run by this point, so all four aggregates exist. The
			' tracker keeps these exact instances, so they are only ever cleared in place and
			' never reassigned. Every constructor must create the tracker, because IsModified and
			' AggregatesTracker read it.
			mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, New Object() {mSubjectKeywords, mPhaseCodes, mFields, mEquation})
		End Sub

		''' <summary>
		''' Constructor that specifies the parent library
		''' </summary>
		''' 
		''' <param name="library">The parent library of this object</param>
		''' 
		''' <remarks></remarks>
		Public Sub New(ByVal library As Library)
			MyBase.New(library)

			mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, New Object() {mSubjectKeywords, mPhaseCodes, mFields, mEquation})
		End Sub

		''' <summary>
		''' Constructor that specifies the library and xml string
		''' </summary>
		''' 
		''' <param name="library">The parent library of this object</param>
		''' <param name="xmlString">The xml used to initialize this object.</param>
		''' 
		''' <remarks></remarks>
		Public Sub New(ByVal library As Library, ByVal xmlString As String)
			MyBase.New(library)

			mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, New Object() {mSubjectKeywords, mPhaseCodes, mFields, mEquation})

			' The tracker already watches the same collections that SetXml refills.
			SetXml(xmlString)
		End Sub

		''' <summary>
		''' Constructor that specifies the parent cer
		''' </summary>
		''' 
		''' <param name="parent">The parent of this object</param>
		''' 
		''' <remarks></remarks>
		Public Sub New(ByVal parent As CerBase)
			MyBase.New(parent)

			mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, New Object() {mSubjectKeywords, mPhaseCodes, mFields, mEquation})
		End Sub

		''' <summary>
		''' Constructor that specifies the parent cer and the cer's xml
		''' </summary>
		''' 
		''' <param name="parent">The parent of this object</param>
		''' <param name="xmlString">a string containing the xml used to initialize this object</param>
		''' 
		''' <remarks></remarks>
		Public Sub New(ByVal parent As CerBase, ByVal xmlString As String)
			MyBase.New(parent)

			mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, New Object() {mSubjectKeywords, mPhaseCodes, mFields, mEquation})

			SetXml(xmlString)
		End Sub

		''' <summary>
		''' Constructor that specfies the parent cer, description and definition keyword
		''' </summary>
		''' 
		''' <param name="parent">The parent of this object.</param>
		''' <param name="description">The description of this object</param>
		''' <param name="definitionKeyword">The definition keyword of this object</param>
		''' 
		''' <remarks></remarks>
		Public Sub New(ByVal parent As CerBase, ByVal description As String, ByVal definitionKeyword As String)
			MyBase.New(parent, description, definitionKeyword)

			mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, New Object() {mSubjectKeywords, mPhaseCodes, mFields, mEquation})
		End Sub

	#End Region

	#Region "Public Interface"

		''' <summary>
		''' Gets the accociated values
		''' </summary>
		''' 
		''' <returns>values</returns>
		''' 
		''' <remarks></remarks>
		Public Overrides ReadOnly Property Values() As System.Collections.Specialized.StringCollection
			Get
				' Returns the live collection, so edits made by a caller change this CER and are
				' saved with it.
				Return mSubjectKeywords
			End Get
		End Property


		Public Overrides ReadOnly Property PhaseCodes() As System.Collections.Specialized.StringCollection
			Get
				Return mPhaseCodes
			End Get
		End Property

		''' <summary>
		''' Gets the equation
		''' </summary>
		''' 
		''' <returns>equation</returns>
		''' 
		''' <remarks></remarks>
		Public ReadOnly Property Equation() As Equation Implements ICer.Equation
			Get
				Return mEquation
			End Get
		End Property

		''' <summary>
		''' Gets or sets the value specified as a field
		''' </summary>
		''' 
		''' <param name="fieldId">field value</param>
		''' 
		''' <remarks></remarks>
		Default Public Property Field(ByVal fieldId As FieldIdEnum) As String Implements ICer.Field, IFields.Item
			Get
				Return mFields(fieldId)
			End Get
			Set(ByVal value As String)
				' Setting Nothing or an empty string removes the field instead of storing a blank,
				' so only non-empty fields are saved.
				If Not value Is Nothing AndAlso value.Length > 0 Then
					mFields(fieldId) = value
				Else
					mFields.Remove(fieldId)
				End If
			End Set
		End Property

		''' <summary>
		''' This is private, so field values are reachable only through IFields.
		''' </summary>
		Private ReadOnly Property IFields_Values() As System.Collections.ICollection Implements IFields.Values
			Get
				Return mFields.Values
			End Get
		End Property

	#End Region

	#Region "Private Data"

		''' <summary>
		''' Gets or sets the equation
		''' </summary>
		'''
		Private Property Value() As String Implements IEquationString.Value
			Get
				' This is private, so it is reachable only through IEquationString.
				Return Me.Equation.ToString
			End Get
			Set(ByVal value As String)
				mEquation.Parse(value)
			End Set
		End Property

	#End Region

	#Region "Methods"

		''' <summary>
		''' Gets a value that indicates whether this object and all its subelements have been modified.
		''' </summary>
		''' 
		''' <value></value>
		''' <returns>True if Me object has been modified. Otherwise false.</returns>
		''' 
		''' <remarks></remarks>
		Public Overrides ReadOnly Property IsModified() As Boolean
			Get
				' Modified if any own property changed or any of the four aggregates did.
				Return PropertiesTracker.HasModifiedValues OrElse mAggregatesTracker.HasModifiedItems
			End Get
		End Property

		Protected Overrides ReadOnly Property AggregatesTracker As AggregatesTracker
			Get
				Return mAggregatesTracker
			End Get
		End Property

		''' <summary>
		''' When overridden in a inherited class, generates the xml used to create this object.
		''' </summary>
		''' 
		''' <returns>xml</returns>
		''' 
		''' <remarks></remarks>
		Public Overrides Function GetXml() As String
	    Dim stream As StringWriter
	    Dim xmlWriter As XmlTextWriter
	    Dim attributes As AttributesCollection

			stream = New System.IO.StringWriter
			xmlWriter = New XmlTextWriter(stream)

			xmlWriter.Formatting = Formatting.Indented

			' The output is a single element with no XML declaration, because WriteStartDocument
			' is never called.
			xmlWriter.WriteStartElement("cer-item")
			attributes = GetAttributes()
			attributes.Write(xmlWriter)
			xmlWriter.WriteEndElement()

			Return stream.ToString
		End Function

		''' <summary>
		''' Initialize Me object from its xml
		''' </summary>
		''' 
		''' <param name="xmlString">xml used to initialize Me object</param>
		''' 
		''' <remarks></remarks>
		Public Overrides Sub SetXml(ByVal xmlString As String)
	    Dim reader As ElementReader

			' Tracking is suspended so that loading does not count as a modification. Finally
			' resumes it even if reading throws.
			SuspendModificationTracking()

			' Clearing first means an attribute missing from the xml leaves that value empty
			' instead of keeping the old one.
			Clear()

			reader = New ElementReader(xmlString)
			Try
				While reader.Read
					' Only a top-level cer-item is read, and any nested element of that name is
					' ignored.
					If reader.CurrentElement = "cer-item" AndAlso reader.ParentElement = String.Empty Then
						Call SetAttributes(reader.GetAttributes)
					End If
				End While
			Finally
				If reader IsNot Nothing Then reader.Dispose()

				ResumeModificationTracking()
			End Try

		End Sub

		''' <summary>
		''' When overridden in a descendent class, returns an attributes collection containing values of properties
		''' that need to be saved and restored for this object.
		''' </summary>
		''' 
		''' <returns>attributes</returns>
		''' 
		''' <remarks>This method can be used to produce an xml to initialize a new object.</remarks>
		Protected Overrides Function GetAttributes() As AttributesCollection
	    Dim attributes As AttributesCollection

			attributes = MyBase.GetAttributes

			attributes.Set("equation", Me.Equation.ToString, False)
			' Field attributes share the element with the fixed ones such as "equation" and
			' "description", so their names share one namespace.
			attributes.Copy(mFields.GetAttributes, False)

			Return attributes
		End Function

		''' <summary>
		''' When overridden in a descendent class, initializes the properties and values in the object from
		''' the attributes provided.
		''' </summary>
		''' 
		''' <param name="attributes">The attributes to read from.</param>
		''' 
	  ''' <remarks>attributes</remarks>
		Protected Overrides Sub SetAttributes(ByVal attributes As AttributesCollection)

			MyBase.SetAttributes(attributes)

			mEquation.BeginUpdate()
			mEquation.Parse(attributes.Item("equation"))
			mEquation.EndUpdate(True)

			' Field events stay off while the stored fields are loaded, then are turned back on.
			mFields.Events = False
			Call mFields.SetAttributes(attributes)
			mFields.Events = True


		End Sub

		''' <summary>
		''' Set the keyword values
		''' </summary>
	  ''' 
	  ''' <param name="xmlKeywords">Space delimited list of subject matter keywords.</param>
		Protected Overrides Sub SetSubjectKeywords(ByVal xmlKeywords As String)

				mSubjectKeywords.Clear()

		    ' Splits on single spaces, so "a b" becomes {"a", "b"}. An empty string yields one
		    ' empty entry, and doubled spaces yield empty entries. Nothing leaves the collection
		    ' empty.
		    If xmlKeywords IsNot Nothing Then mSubjectKeywords.AddRange(xmlKeywords.Split(CChar(" ")))

		End Sub

    Protected Overrides Sub SetPhaseCodes(ByVal xmlCodes As String)

        ' Cleared in place because the aggregates tracker holds this instance.
        mPhaseCodes.Clear()

        If xmlCodes IsNot Nothing Then mPhaseCodes.AddRange(xmlCodes.Split(CChar(" ")))

    End Sub

		''' <summary>
		''' Clears any data
		''' </summary>
		''' 
		''' <remarks></remarks>
  Protected Overrides Sub Clear()

      ' The base resets only description and keyword. Parent, library and indenture level are
      ' kept.
      Call MyBase.Clear()

      mPhaseCodes.Clear()
			mSubjectKeywords.Clear()

			mFields.Clear()

			mEquation.Clear()
		End Sub 'Clear 

	#End Region

	#Region "Private Data"

			''' <summary>
			''' Created at initialization and never reassigned, because the aggregates tracker
			''' refers to these instances.
			''' </summary>
			Private mSubjectKeywords As New System.Collections.Specialized.StringCollection
      Private mPhaseCodes As New System.Collections.Specialized.StringCollection
			Private mAggregatesTracker As AggregatesTracker

			Private mFields As New FieldCollection
			Private mEquation As New Equation

	#End Region

End Class
End Namespace
