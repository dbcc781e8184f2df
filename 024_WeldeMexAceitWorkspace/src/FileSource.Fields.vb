''' <summary>
''' The state of a FileSource: where it is, what it is, its cached data, its keys and its binding
''' to the file system.
''' </summary>
Partial Public Class FileSource

    Private mPath As String
    Private mName As String
    Private mType As SourceTypeEnum
    Private mIsModified As Boolean

    ''' <summary>The data read or set, until Revert; Nothing when not read yet.</summary>
    Private mFileData As Byte()

    ''' <summary>The file system item behind this source, bound on first use.</summary>
    Private mFileWrapper As FileWrapper

    ''' <summary>Set once the children have been read from the file system.</summary>
    Private mHasExpandedChildren As Boolean

    Private mDecryptionKey As WeldeMex.Aceit.Util.Cryptography.KeyBase
    Private mEncryptionKey As WeldeMex.Aceit.Util.Cryptography.KeyBase
    Private mEncryptionDisabled As Boolean

    Private mProgressBroadcastGroupId As Integer

End Class
