Imports System.Text

Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.Broadcasting


''' <summary>
''' This interface is provided for COM Interop. It does not offer any
'''   functionality above and beyond what is provided by the
'''   <see cref="FileSource"/> class.
''' </summary>
<System.Runtime.InteropServices.Guid("BA0B2DF1-6A22-4609-B77D-02ECB18D6908")> _
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsDual)> _
Public Interface IFileSource
	Inherits ISourceBase

#Region "Properties"
	'''<summary>
	'''The type of the file.
	'''</summary>
	Shadows ReadOnly Property Type As SourceTypeEnum

	'''<summary>
	'''The name of the file.
	'''</summary>
	Shadows ReadOnly Property Name As String

	'''<summary>
	'''The parent of this source.
	'''</summary>
	Shadows ReadOnly Property Parent As SourceBase

	'''<summary>
	'''The children of this source.
	'''</summary>
	Shadows ReadOnly Property Children As SourceCollection

	''' <summary>
	''' The UTC timestamp of when this contents of this source were last
	'''   modified.
	''' </summary>
	Shadows ReadOnly Property Timestamp As Date

	'''<summary>
	'''The PID of the process that owns the file.
	'''</summary>
	Shadows ReadOnly Property Owner As Integer

	'''<summary>
	'''Returns the path, not including the file name.
	'''</summary>
	ReadOnly Property Path As String

	'''<summary>
	'''Returns the Path and Name concatenated where required.
	'''</summary>
	ReadOnly Property FullName As String

	''' <summary>
	''' Returns True if the file is compressed.
	''' </summary>
	ReadOnly Property IsArchived As TriState

	''' <summary>
	''' Returns True if the file is encrypted.
	''' </summary>
	ReadOnly Property IsEncrypted As TriState

	'''<summary>
	'''IsModified is set to true if the file has been modified since
	'''  the last commit.
	'''</summary>
	Shadows Property IsModified As Boolean

	'''<summary>
	'''The Key used to encrypt subsequent commits.
	'''</summary>
	Property EncryptionKey As KeyBase

	'''<summary>
	'''The Key used to decrypt this file.
	'''</summary>
	Property DecryptionKey As KeyBase

#End Region

#Region "Methods"
	''' <summary>
	''' Returns one of the DataStatusEnum values. Error is -1, so a negative result means the
	''' status could not be determined.
	''' </summary>
	Function GetDataStatus() As DataStatusEnum

	'''<summary>
	'''Returns the bytes that comprise this file.
	'''</summary>
	Shadows Function GetBytes() As Byte()

	'''<summary>
	'''Sets the bytes that comprise this source.
	'''</summary>
	Shadows Sub SetBytes(Bytes As Byte())

	'''<summary>
	'''Returns the text that comprise this file.
	'''</summary>
	Shadows Function GetText(Encoding As TextEncodingEnum) As String

	'''<summary>
	'''Sets the text that compromises this file.
	'''</summary>
	Shadows Sub SetText(Data As String, Encoding As TextEncodingEnum)

	''' <summary>
	''' Forces the file to be committed even if it was not modified
	'''   or the specified path is the same path loaded.
	''' </summary>
	Shadows Sub Commit(Force As Boolean)

	''' <summary>
	''' Copy and the other inherited members are redeclared with Shadows so that they appear on
	''' this dual COM interface itself. COM clients do not see members inherited from a base
	''' interface.
	''' </summary>
	Shadows Function Copy() As SourceBase

	'''<summary>
	'''Reverts any uncommitted changes.
	'''</summary>
	Shadows Sub Revert()

	''' <summary>
	''' Adds a listener. Listeners are broadcaster of generic COM events.
	'''   For more information, refer to <see cref="_TaggedEvent">taggedEvent
	'''   class</see>.
	''' </summary>
	Shadows Function AddListener(Listener As IBroadcastListener, Type As BroadcastTypeFlags) As Integer

	''' <summary>
	''' Removes the specified listener.
	''' </summary>
	Shadows Sub RemoveListener(Listener As IBroadcastListener, Type As BroadcastTypeFlags)

	'''<summary>
	'''Finalizes this instance.
	'''</summary>
	Shadows Sub Dispose()

	''' <summary>
	''' Saves the file to disk, and marks it as Managed and Unmodified.
	''' </summary>
	''' <exception cref="IO.IOException">File destination is locked.</exception>
	''' <exception cref="NullReferenceException">Path is null.</exception>
	''' <exception cref="UnauthorizedAccessException">Insufficient permissions.</exception>
	Sub CommitAs(FullName As String)

	''' <summary>
	''' Reads the source file from disk and replaces any current data. The
	'''   Path, Timestamp, and ReadOnly properties are replaced with the
	'''   information from the File object.
	''' </summary>
	''' <exception cref="IO.FileNotFoundException">File not found.</exception>
	Sub ImportFile(FullName As String)

	''' <summary>
	''' Writes the current file content to disk. File attributes are not
	'''   changed.
	''' </summary>
	Sub ExportFile(FullName As String)

#End Region

End Interface
