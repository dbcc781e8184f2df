Imports System.Text

Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Broadcasting


''' <summary>
''' This interface is provided for COM Interop. It does not offer any
'''   functionality above and beyond what is provided by the
'''   <see cref="SourceBase"/> class.
''' </summary>
<System.Runtime.InteropServices.Guid("D1C2AFD2-80B8-4CD5-AF27-144AA43DAE05")> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface ISourceBase

#Region "Properties"
	ReadOnly Property Type As SourceTypeEnum

	''' <summary>
	''' SourceCollection.Find matches this value without regard to case.
	''' </summary>
	ReadOnly Property Name As String

	''' <summary>
	''' Nothing for a source produced by Copy, because the copy is requested without a parent.
	''' </summary>
	ReadOnly Property Parent As SourceBase

	''' <summary>
	''' Returns Nothing once the source has been disposed.
	''' </summary>
	ReadOnly Property Children As SourceCollection

	''' <summary>
	''' The UTC timestamp of when this contents of this source were last
	'''   modified.
	''' </summary>
	ReadOnly Property Timestamp As Date

	'''<summary>
	'''The PID of the process that owns the source.
	'''</summary>
	ReadOnly Property Owner As Integer

	'''<summary>
	'''IsModified is set to true if the source has been modified since
	'''  the last commit.
	'''</summary>
	Property IsModified As Boolean

#End Region

#Region "Methods"
	'''<summary>
	'''Returns the bytes that comprise this source.
	'''</summary>
	Function GetBytes() As Byte()

	'''<summary>
	'''Sets the bytes that comprise this source.
	'''</summary>
	Sub SetBytes(Bytes As Byte())

	'''<summary>
	'''Returns the text that comprise this source.
	'''</summary>
	Function GetText(Encoding As TextEncodingEnum) As String

	'''<summary>
	'''SetText sets the text that compromises this source, using the
	'''   specified encoding.
	'''</summary>
	Sub SetText(Text As String, Encoding As TextEncodingEnum)

	''' <summary>
	''' If force is not set, this method commits the source only if the
	'''   Modified flag is set. If the source is modified, its Modified flag
	'''   is cleared, the commit method is invoked for any child source, and
	'''   the onCommit method is invoked.
	''' If force is set, the commit and Commit methods are invoked regardless
	'''   of the value of the Modified flag.
	''' </summary>
	Sub Commit(Force As Boolean)

	''' <summary>
	''' Resets the Modified flag, then invokes the revert method for any
	'''   child method. Also invokes the onRevert method.
	''' </summary>
	Sub Revert()

	''' <summary>
	''' Produces a copy with no parent. See CopyTo in SourceBase.
	''' </summary>
	Function Copy() As SourceBase

	''' <summary>
	''' Adds a listener. Listeners are broadcaster of generic COM events.
	'''   For more information, refer to <see cref="_TaggedEvent">taggedEvent
	'''   class</see>.
	''' </summary>
	Function AddListener(Listener As IBroadcastListener, type As BroadcastTypeFlags) As Integer

	''' <summary>
	''' Removes the specified listener.
	''' </summary>
	Sub RemoveListener(Listener As IBroadcastListener, type As BroadcastTypeFlags)

	'''<summary>
	'''Finalizes this instance.
	'''</summary>
	Sub Dispose()

#End Region

End Interface
