' Abstract base for CER items that holds the description, definition keyword, parent, owning
' library and indenture level. Description and definition keyword changes made through the
' properties pass through a PropertiesTracker that reports to OnModified. GetAttributes and
' SetAttributes move these values to and from an AttributesCollection, with subject keywords and
' phase codes written as space-delimited strings. Cer calls the base versions first and then adds
' its own attributes. Splitting the strings back into collections is left to the overridable
' SetSubjectKeywords and SetPhaseCodes hooks, which do nothing here.
Option Compare Text
Option Strict On
Option Explicit On

Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Events
Imports System.Runtime.InteropServices
Namespace Methodology
<ComVisible(True), _
 Guid("6FB2D698-DFF5-4498-93FB-3B60F176EF95")> _
Partial Public MustInherit Class CerBase
	Inherits ModifiedObjectBase
    Implements IDescription, IDefinitionKeyword, WeldeMex.Aceit.Librarian.Wbs.ISubjectKeywords, WeldeMex.Aceit.Librarian.Wbs.IPhaseCodes, ICerBase


	#Region "Constructors"

		Public Sub New()
			MyBase.New()
		End Sub

		''' <summary>
		''' Takes the library directly, so the item has no parent and an indenture level of 0.
		''' </summary>
		Public Sub New(ByVal library As Library)
			MyBase.New()
			mLibrary = library
		End Sub

		''' <summary>
		''' Assigns through the Parent property so that the level and library are derived from the
		''' parent.
		''' </summary>
		Public Sub New(ByVal parent As CerBase)
			MyBase.New()
			Me.Parent = parent
		End Sub

		''' <summary>
		''' Chains to the parent constructor first, then writes the fields directly instead of
		''' through the tracked property setters.
		''' </summary>
		Public Sub New(ByVal parent As CerBase, ByVal description As String, ByVal definitionKeyword As String)
			Me.New(parent)
			mDescription = description
			mDefinitionKeyword = definitionKeyword
		End Sub

	#End Region

	#Region "Public Interface"

		''' <summary>
		''' Gets or sets the parent of Me object
		''' </summary>
		''' 
		''' <value>cer</value>
		''' 
		''' <remarks></remarks>
		Public Property Parent() As CerBase
			Get
				Return mParent
			End Get
			Set(ByVal value As CerBase)

				mParent = value

				' A child sits one level below its parent, so a parent at level 0 gives 1 and its
				' child gives 2. Setting Nothing resets the level to 0 and also drops the library,
				' even one passed to the library constructor.
				If Not value Is Nothing Then
					mIndentureLevel = value.IndentureLevel + 1
					mLibrary = Parent.Library
				Else
					mIndentureLevel = 0
					mLibrary = Nothing
				End If
			End Set
		End Property

		''' <summary>
		''' Gets the parent library of Me object
		''' </summary>
		''' 
		''' <value>library</value>
		''' 
		''' <remarks></remarks>
		Public ReadOnly Property Library() As Library Implements ICerBase.Library
			Get
				Return mLibrary
			End Get
		End Property

		''' <summary>
		''' Gets the level of Me object from the top library
		''' </summary>
		''' 
		''' <value></value>
		''' 
		''' <remarks></remarks>
		Public ReadOnly Property IndentureLevel() As Integer Implements ICerBase.IndentureLevel
			Get
				Return mIndentureLevel
			End Get
		End Property

		''' <summary>
		''' Gets or sets the descsription
		''' </summary>
		''' 
		''' <value></value>
		''' 
		''' <remarks></remarks>
		Public Property Description() As String Implements IDescription.Value, ICerBase.Description
			Get
				Return mDescription
			End Get
			Set(ByVal value As String)
				' Goes through the tracker rather than assigning the field, so the change can be
				' seen by IsModified.
				PropertiesTracker.SetValue(mDescription, value)
			End Set
		End Property

		''' <summary>
		''' Gets or sets the definition keyword
		''' </summary>
		''' 
		''' <value></value>
		''' 
		''' <remarks></remarks>
		Public Property DefinitionKeyword() As String Implements IDefinitionKeyword.Value, ICerBase.DefinitionKeyword
			Get
				Return mDefinitionKeyword
			End Get
			Set(ByVal value As String)
				PropertiesTracker.SetValue(mDefinitionKeyword, value)
			End Set
		End Property

	#End Region

	#Region "Private Data"

		Protected Overrides ReadOnly Property PropertiesTracker() As PropertiesTracker
			Get
				Return mPropertiesTracker
			End Get
		End Property

		''' <summary>
		''' Get the common collection of XML attributes
		''' </summary>
		''' 
		''' <returns>common collection of attributes</returns>
		''' 
		''' <remarks></remarks>
    Protected Overridable Function GetAttributes() As AttributesCollection

      GetAttributes = New AttributesCollection

      GetAttributes.Set("description", Me.Description, True)
      GetAttributes.Set("definition-keyword", Me.DefinitionKeyword, True)
      ' StringCollection arguments bind to the first overload below; for values A and B this
      ' yields "A B", and an empty collection yields Nothing.
      GetAttributes.Set("subject-keywords", GetSpaceDelimitedString(Values), True)
      GetAttributes.Set("phase-codes", GetSpaceDelimitedString(PhaseCodes), True)

    End Function

		''' <summary>
		''' Writes the fields directly, so loaded values bypass the tracker; the keyword and phase
		''' strings go to the overridable hooks.
		''' </summary>
		Protected Overridable Sub SetAttributes(ByVal attributes As AttributesCollection)

      mDescription = attributes.Item("description")
      mDefinitionKeyword = attributes.Item("definition-keyword")
      SetSubjectKeywords(attributes.Item("subject-keywords"))
      SetPhaseCodes(attributes.Item("phase-codes"))

    End Sub

		''' <summary>
		''' Resets only the description and definition keyword; parent, library and indenture level
		''' stay as they are.
		''' </summary>
		Protected Overridable Sub Clear()

      mDescription = Nothing
      mDefinitionKeyword = Nothing

    End Sub

    Protected Overridable Sub SetSubjectKeywords(ByVal xmlKeywords As String)

    End Sub

    Protected Overridable Sub SetPhaseCodes(ByVal xmlCodes As String)

    End Sub


    ''' <summary>
    ''' Copies into an array of exactly Count elements (upper bound 2 for three items) and joins
    ''' them with single spaces. A null or empty collection falls through and returns Nothing.
    ''' </summary>
    Private Function GetSpaceDelimitedString(ByVal collection As Specialized.StringCollection) As String

      If Not collection Is Nothing AndAlso collection.Count > 0 Then

        Dim strings() As String
        ReDim strings(collection.Count - 1)

        collection.CopyTo(strings, 0)
        Return String.Join(" "c, strings)

      End If

    End Function

    Private Function GetSpaceDelimitedString(ByVal collection As ICollection) As String

      If Not collection Is Nothing AndAlso collection.Count > 0 Then

        Dim strings() As String

        ReDim strings(collection.Count - 1)

        collection.CopyTo(strings, 0)

        Return String.Join(" "c, strings)

      End If

    End Function

    ''' <summary>
    ''' Appends each value with a leading space after the first, so A, B, C gives "A B C". Null
    ''' input or no values returns Nothing.
    ''' </summary>
    Private Function GetSpaceDelimitedString(ByVal values As IEnumerable) As String

      Dim str As String

      If values IsNot Nothing Then

        Dim value As String
        For Each value In values

          If str IsNot Nothing Then
            str &= " " & value
          Else
            str &= value
          End If

        Next value

        Return str

      End If

    End Function

		''' <summary>
		''' Assigning mParent directly skips the level and library updates done by the Parent
		''' setter.
		''' </summary>
		Protected mParent As CerBase
        Protected mDescription As String
        Protected mDefinitionKeyword As String

        Private mIndentureLevel As Integer
		Private mLibrary As Library

        Private mPropertiesTracker As New PropertiesTracker(Me, AddressOf OnModified)

	#End Region

End Class
End Namespace
