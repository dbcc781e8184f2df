Imports System.Xml

Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Cryptography


Public MustInherit Class SignedXmlDataObjectBase
	Inherits XmlDataObjectBase

	Public MustOverride Function GetUnsignedXml() As String

#Region "Constructors"
	''' <summary>
	''' Default constructor.
	''' </summary>
	Public Sub New()
	End Sub

	''' <summary>
	''' Constructor
	''' </summary>
	''' <param name="source">Source of the session.</param>
	''' <remarks>When <c>source != nothing</c>, will listen to the source
	'''   for modifications.</remarks>
	Public Sub New(ByVal source As SourceBase)
		MyBase.New(source)
	End Sub

	''' <summary>
	''' Constructor
	''' </summary>
	''' <param name="source">Source of the object.</param>
	''' <param name="listenForSourceModifications">True to check the source
	'''   for modifications before load, False not to.</param>
	''' <remarks>Will listen to the source for modifications.</remarks>
	Public Sub New(ByVal source As SourceBase, ByVal listenForSourceModifications As Boolean)
		MyBase.New(source, listenForSourceModifications)
	End Sub

#End Region 'Constructors

#Region "Properties"
	''' <summary>
	''' If set, replaces internal signing key; if not set returns internal
	''' key.
	''' </summary>
	Public Overridable Property SigningKey() As ISigningKey
		Get
			Return Me.mSigningKey
		End Get
		Set(ByVal value As ISigningKey)
			Me.mSigningKey = value
		End Set
	End Property

	''' <summary>
	''' Requests a deep load before returning, so reading the signature can trigger a load of
	''' the source.
	''' </summary>
	Public ReadOnly Property Signature() As SignatureBase
		Get
			LoadSource(False, True)
			Return Me.mSignature
		End Get
	End Property

	Protected ReadOnly Property SignedContent() As String
		Get
			Dim signature_ As SignatureBase = Me.Signature
			If signature_ IsNot Nothing Then
				Return signature_.SignedContent
			End If
			Return Nothing
		End Get
	End Property

	Protected ReadOnly Property HasSignedContent() As Boolean
		Get
			' False once the object is modified, because the stored signature covers only the
			' content as it was loaded.
			Return Not Me.IsModified AndAlso Me.Signature IsNot Nothing
		End Get
	End Property

#End Region

#Region "Methods"
	''' <summary>
	'''   Returns the session data as unencrypted xml.
	''' </summary>
	''' <returns>Session data as unencrypted xml.</returns>
	''' <remarks>The order of attribute and element definitions (and the
	'''   character case of the text defining them) is fixed for backwards
	'''   compatability.</remarks>
	Public NotOverridable Overrides Function GetXml() As String
		' Unmodified signed content is returned verbatim so its signature stays valid.
		If Not Me.IsModified AndAlso Me.mSignature IsNot Nothing Then
			Return Me.mSignature.SignedContent
		ElseIf Not Me.IsModified AndAlso Not Me.HasLoadedSource AndAlso Me.Source IsNot Nothing Then
			Return Me.Source.GetData(Me.Encoding)
		End If
		Dim unsignedXml As String = Me.GetUnsignedXml()
		' Content is signed only when the key is usable. Otherwise the unsigned xml is
		' returned as is, and Nothing stays Nothing.
		If unsignedXml IsNot Nothing AndAlso SignatureBase.CanSignWith(Me.mSigningKey) Then
			Return EnvelopedSignature.Sign(unsignedXml, Me.mSigningKey)
		End If
		Return unsignedXml
	End Function

	''' <summary>A copy signs with the same key as the object it copies.</summary>
	Protected Sub Copy(ByVal dataObject As SignedXmlDataObjectBase)
		Me.mSigningKey = dataObject.mSigningKey
	End Sub

	''' <summary>
	''' Wraps the given xml as an enveloped signature. GetXml and Signature rely on this being
	''' set after a load.
	''' </summary>
	Protected Overloads Sub AttachSignature(ByVal xmlString As String)
		Me.mSignature = New EnvelopedSignature(xmlString)
	End Sub

#End Region

#Region "Members"
	Private mSignature As SignatureBase

	''' <summary>
	''' The key that will be used to sign the generated xml header
	''' </summary>
	Private mSigningKey As ISigningKey

#End Region

End Class
