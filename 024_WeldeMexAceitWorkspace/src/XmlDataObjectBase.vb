Imports System.Text

Public MustInherit Class XmlDataObjectBase
	Inherits DataObjectBase

	Public MustOverride Overloads Sub SetXml(ByVal xmlString As String)

	Public MustOverride Overloads Function GetXml() As String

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

	Protected Overridable ReadOnly Property Encoding() As Encoding
		Get
			' The same encoding is used for reading and writing the source. An override
			' changes both.
			Return System.Text.Encoding.UTF8
		End Get
	End Property

	Protected Overrides Function OnLoadingSource(reloading As Boolean, deep As Boolean) As Boolean
		' Loading done by the base class takes precedence. Only a deep load reparses the
		' source text here.
		If MyBase.OnLoadingSource(reloading, deep) Then Return True

		If deep AndAlso Me.Source IsNot Nothing Then
			Me.SetXml(Me.Source.GetData(Me.Encoding))
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Sealed so that the text written back to the source always comes from GetXml.
	''' </summary>
	Protected NotOverridable Overrides Sub OnUpdatingSource()
		If Source IsNot Nothing Then
			Source.SetData(GetXml(), Encoding)
		End If
	End Sub

End Class
