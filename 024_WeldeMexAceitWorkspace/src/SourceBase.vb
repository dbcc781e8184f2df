' Abstract base for sources: byte data with a text layer over it, parent and child links, commit,
' revert and copy hooks, and listener groups inherited from BroadcasterBase. Derived classes
' supply the data, name, type, modified flag and the protected Commit and CopyTo. The public
' Commit and Copy pass on to those, with the source itself as caller, or with no parent and no
' name. The group of the first SourceModified subscription is remembered so that
' BroadcastModification can notify it. Disposal also disposes the children.
Imports System.Collections.Generic
Imports System.Text

Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Broadcasting
Imports System.Runtime.InteropServices


''' <summary>
''' Base class for sources.
'''</summary>
<Global.System.Runtime.InteropServices.Guid("2EE24344-5749-4F24-97C4-6C11C6BB0008")> _
<Global.System.Runtime.InteropServices.ComVisible(True)> _
Public MustInherit Class SourceBase
	Inherits BroadcasterBase
	Implements IDisposable
	Implements ISourceBase

#Region "Constructors"
	Protected Sub New(parent As SourceBase)
		mParent = parent
	End Sub

	Protected Sub New()
	End Sub

#End Region

#Region "Properties"
	''' <summary>
	''' Decodes the derived class's bytes with the given encoding. A Nothing byte array yields
	''' Nothing, not an empty string.
	''' </summary>
	Public Function GetData(encoding As Encoding) As String
		If encoding Is Nothing Then Throw New ArgumentException("invalid encoding")
		Dim data As Byte() = Me.GetData()
		If data IsNot Nothing Then
			Return encoding.GetString(Me.GetData())
		End If
		Return Nothing
	End Function

	''' <summary>
	''' Nothing or empty text is passed on as an empty byte array rather than Nothing.
	''' </summary>
	Public Sub SetData(data As String, encoding As Encoding)
		If encoding Is Nothing Then Throw New ArgumentException("invalid encoding")
		If data IsNot Nothing AndAlso data.Length > 0 Then
			Me.SetData(encoding.GetBytes(data))
		Else
			Me.SetData(New Byte() {})
		End If
	End Sub

	Public MustOverride ReadOnly Property Type As SourceTypeEnum Implements ISourceBase.Type

	Public MustOverride ReadOnly Property Name As String Implements ISourceBase.Name

	Public Overridable ReadOnly Property FullName As String
		Get
			Return Name
		End Get
	End Property

	Public Overridable ReadOnly Property Children As SourceCollection Implements ISourceBase.Children
		Get
			Return mChildren
		End Get
	End Property

	''' <summary>
	''' Forms the broadcaster's instance name from the type name and the quoted Name, e.g.
	''' FileSource("a.txt"). It returns Nothing when Name is Nothing or empty.
	''' </summary>
	Protected Overrides ReadOnly Property InstanceName As String
		Get
			Dim instance As String = Nothing
			If Name IsNot Nothing AndAlso Name.Length > 0 Then
				instance = String.Format("{0}(""{1}"")", TypeName(Me), Name)
			End If
			Return instance
		End Get
	End Property

	Public ReadOnly Property Parent As SourceBase Implements ISourceBase.Parent
		Get
			Return mParent
		End Get
	End Property

	''' <summary>
	''' The UTC timestamp of when this contents of this source were last
	'''   modified.
	''' </summary>
	Public ReadOnly Property Timestamp As Date Implements ISourceBase.Timestamp
		Get
			Return mTimestamp
		End Get
	End Property

	Public ReadOnly Property Owner As Integer Implements ISourceBase.Owner
		Get
			Return mOwner
		End Get
	End Property

	Public MustOverride Property IsModified As Boolean Implements ISourceBase.IsModified

	Public MustOverride Function GetData() As Byte() Implements ISourceBase.GetBytes

	'''<exclude/>
	Public MustOverride Sub SetData(data As Byte()) Implements ISourceBase.SetBytes

	Public MustOverride Function GetData(encoding As TextEncodingEnum) As String Implements ISourceBase.GetText

	'''<exclude/>
	Public MustOverride Sub SetData(data As String, encoding As TextEncodingEnum) Implements ISourceBase.SetText

#End Region

#Region "Methods"
	Public Sub Commit()
		Me.Commit(False, Me)
	End Sub

	Public Overridable Sub Commit(force As Boolean) Implements ISourceBase.Commit
		Me.Commit(force, Me)
	End Sub

	'''<exclude/>
	Protected Friend MustOverride Sub Commit(force As Boolean, caller As SourceBase)

	Public MustOverride Sub Revert() Implements ISourceBase.Revert

	''' <summary>
	''' Passes no parent and no name to CopyTo; the derived class decides what a copy gets in that
	''' case.
	''' </summary>
	Public Overridable Function Copy() As SourceBase Implements ISourceBase.Copy
		Return Me.CopyTo(Nothing, Nothing)
	End Function

	'''<exclude/>
	Protected Friend MustOverride Function CopyTo(parent As SourceBase, name As String) As SourceBase

	Public Overridable Overloads Function AddListener(listener As IBroadcastListener, type As BroadcastTypeFlags) As Integer Implements ISourceBase.AddListener
		If listener Is Nothing Then
			Throw New ArgumentNullException("listener")
		End If

		' A negative result is decoded by bitwise complement, e.g. -4 gives 3, so the listener
		' always joins a non-negative group id.
		Dim broadcastGroupId As Integer = MyBase.AddBroadcastGroup(type)
		If broadcastGroupId < 0 Then
			broadcastGroupId = Not broadcastGroupId 'it's a bitwise complement
		End If

		MyBase.AddListener(listener, broadcastGroupId)
		' Only the first SourceModified subscription records its group. A type that combines
		' SourceModified with other flags fails this equality test and is not recorded.
		If mModificationBroadcastGroupId < 0 AndAlso type = BroadcastTypeFlags.SourceModified Then
			mModificationBroadcastGroupId = broadcastGroupId
		End If

		Return broadcastGroupId
	End Function

	''' <summary>
	''' Unlike AddListener, this never creates a group. A Nothing listener is ignored silently, but
	''' an unknown group or an absent listener throws.
	''' </summary>
	Public Overridable Overloads Sub RemoveListener(listener As IBroadcastListener, type As BroadcastTypeFlags) Implements ISourceBase.RemoveListener
		If listener IsNot Nothing Then
			Dim broadcastGroupId As Integer = MyBase.GetBroadcastGroupId(type)
			If broadcastGroupId >= 0 Then
				If MyBase.HasListener(listener, broadcastGroupId) Then
					MyBase.RemoveListener(listener, broadcastGroupId)
				Else
					Throw New ArgumentException("listener not registered in the specified group")
				End If
			Else
				Throw New InvalidOperationException("group does not exist")
			End If
		End If
	End Sub

	Public Overridable Sub Dispose() Implements IDisposable.Dispose, ISourceBase.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

	''' <summary>
	''' Sends nothing until a listener has subscribed with exactly SourceModified, because the
	''' stored group id stays -1 until then.
	''' </summary>
	Protected Sub BroadcastModification()
		If mModificationBroadcastGroupId >= 0 Then
			Dim args As New BroadcastArgs(BroadcastTypeFlags.SourceModified)
			MyBase.BeginBroadcast(Me, args, mModificationBroadcastGroupId)
		End If
	End Sub

	''' <summary>
	''' Maps the enum to a framework encoding. Unlisted values return Nothing, which makes
	''' GetData(Encoding) and SetData(String, Encoding) throw ArgumentException if passed straight
	''' through.
	''' </summary>
	Protected Function GetEncoding(encoding As TextEncodingEnum) As System.Text.Encoding
		Select Case encoding
			Case TextEncodingEnum.ASCII
				Return System.Text.Encoding.ASCII
			Case TextEncodingEnum.BigEndianUnicode
				Return System.Text.Encoding.BigEndianUnicode
			Case TextEncodingEnum.Default
				Return System.Text.Encoding.Default
			Case TextEncodingEnum.Unicode
				Return System.Text.Encoding.Unicode
			Case TextEncodingEnum.UTF7
				Return System.Text.Encoding.UTF7
			Case TextEncodingEnum.UTF8
				Return System.Text.Encoding.UTF8
		End Select
		Return Nothing
	End Function

	''' <summary>
	''' An exception from one child's Dispose is swallowed so the remaining children are still
	''' disposed. Afterwards Children returns Nothing.
	''' </summary>
	Protected Overridable Sub Dispose(disposing As Boolean)
		If disposing AndAlso mChildren IsNot Nothing Then
			For Each child As SourceBase In mChildren
				Try
					child.Dispose()
				Catch ex As Exception
				End Try
			Next
			mChildren = Nothing
		End If
	End Sub

#End Region

#Region "Members"
	Private mParent As SourceBase
	Private mChildren As SourceCollection = New SourceCollection()
	Private mTimestamp As Date = Date.MinValue
	Private mOwner As Integer = -1
	''' <summary>
	''' -1 means no SourceModified group has been seen yet. AddListener sets it once, and
	''' BroadcastModification reads it.
	''' </summary>
	Private mModificationBroadcastGroupId As Integer = -1

#End Region

End Class
