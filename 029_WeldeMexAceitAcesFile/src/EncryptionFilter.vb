Imports System.Security.Cryptography
Imports System.IO

''' <summary>
''' Encrypts and decrypts whole byte arrays with DES or Rijndael, using a key derived from the
''' password. An empty password or NoEncryption makes both directions return the input unchanged.
''' Every method other than DES falls to Rijndael.
''' </summary>
Public Class EncryptionFilter

    Private mMethod As EncryptionSchemeEnum = EncryptionSchemeEnum.NoEncryption
    Private mEncryptKey As String = String.Empty
    ''' <summary>
    ''' Cached hash of the password. The Password setter clears it so it is recomputed.
    ''' </summary>
    Private mHashedKey As String = String.Empty

#Region "Public Methods"

	Public Sub New()
	End Sub

	Public Sub New(ByVal method As EncryptionSchemeEnum, ByVal password As String)
		Me.mMethod = method
		Me.mEncryptKey = password
	End Sub

    Public Property Method() As EncryptionSchemeEnum
        Get
            Return mMethod
        End Get
        Set(ByVal value As EncryptionSchemeEnum)
            mMethod = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return mEncryptKey
        End Get
        Set(ByVal value As String)
            Me.mEncryptKey = value
            Me.mHashedKey = String.Empty
        End Set
    End Property

    ''' <summary>
    ''' The 16-byte MD5 digest becomes a 16-character ASCII string, one character per byte. GetBytes
    ''' later gives 16 bytes for Rijndael's key, and the first 8 characters give DES its 8-byte key.
    ''' ASCII decoding maps bytes above 127 to '?', and both directions use that same mapped text,
    ''' so encryption and decryption agree.
    ''' </summary>
    Private ReadOnly Property HashedKey() As String
        Get
            If Me.mHashedKey = String.Empty Then
                Dim mdMd5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
                Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(mEncryptKey)
                Me.mHashedKey = System.Text.Encoding.ASCII.GetString(mdMd5.ComputeHash(bytes))
            End If

            Return Me.mHashedKey
        End Get
    End Property

    Public Function Encrypt(ByVal source() As Byte) As Byte()
        Dim encryptedData() As Byte

        If mEncryptKey = String.Empty OrElse Me.mMethod = EncryptionSchemeEnum.NoEncryption Then
            Return source
        End If
        Dim cryptoStream As CryptoStream
        Dim outFile As System.IO.MemoryStream = New System.IO.MemoryStream

        If Me.mMethod = EncryptionSchemeEnum.DES Then
            Dim desTransform As DES
            desTransform = (System.Security.Cryptography.DES.Create())
            desTransform.Key = (System.Text.Encoding.ASCII.GetBytes(HashedKey.Substring(0, 8)))
            desTransform.IV = (System.Text.Encoding.ASCII.GetBytes(HashedKey.Substring(0, 8)))
            cryptoStream = New CryptoStream(outFile, desTransform.CreateEncryptor(), CryptoStreamMode.Write)
        Else
            Dim aesTransform As Rijndael
            aesTransform = (Rijndael.Create())
            aesTransform.Key = (System.Text.Encoding.ASCII.GetBytes(HashedKey))
            aesTransform.IV = (System.Text.Encoding.ASCII.GetBytes(HashedKey))
            cryptoStream = New CryptoStream(outFile, aesTransform.CreateEncryptor(), CryptoStreamMode.Write)
        End If

        cryptoStream.Write(source, 0, source.Length)
        ' FlushFinalBlock writes the padded last block before ToArray. Without it the output would
        ' lack that block.
        cryptoStream.FlushFinalBlock()

        encryptedData = outFile.ToArray

        cryptoStream.Close()

        Return encryptedData
    End Function

    ''' <summary>
    ''' Rewinds to the start and reads the whole file in one Read before decrypting. Returns Nothing
    ''' for a null stream.
    ''' </summary>
    Public Function Decrypt(ByVal source As FileStream) As Byte()
        If source Is Nothing = False Then
            source.Position = 0
            Dim data(source.Length - 1) As Byte
            source.Read(data, 0, data.Length)
            Return Decrypt(data)
        End If

        Return Nothing
    End Function

	Public Function Decrypt(ByVal source() As Byte) As Byte()
        If mEncryptKey = String.Empty OrElse Me.mMethod = EncryptionSchemeEnum.NoEncryption Then
            Return source
        End If

        Dim returnBytes() As Byte
        Dim outFile As System.IO.MemoryStream = New System.IO.MemoryStream(source)
		Dim cryptoStream As CryptoStream
		Dim actualBytes As Integer
		If Me.mMethod = EncryptionSchemeEnum.DES Then
			Dim desTransform As DES
			desTransform = (System.Security.Cryptography.DES.Create())
			desTransform.Key = (System.Text.Encoding.ASCII.GetBytes(HashedKey.Substring(0, 8)))
			desTransform.IV = (System.Text.Encoding.ASCII.GetBytes(HashedKey.Substring(0, 8)))
			cryptoStream = New CryptoStream(outFile, desTransform.CreateDecryptor(), CryptoStreamMode.Read)
		Else
			Dim aesTransform As Rijndael
			aesTransform = (Rijndael.Create())
			aesTransform.Key = (System.Text.Encoding.ASCII.GetBytes(HashedKey))
			aesTransform.IV = (System.Text.Encoding.ASCII.GetBytes(HashedKey))
			cryptoStream = New CryptoStream(outFile, aesTransform.CreateDecryptor(), CryptoStreamMode.Read)
		End If

        ' Padding only shrinks the plaintext, so source.Length + 101 elements always fit. For
        ' example, 32 ciphertext bytes get a 133-element buffer, and the result is trimmed to the
        ' bytes read.
        ReDim returnBytes(source.Length + 100)

        Try
            ' Any read failure, such as bad padding from a wrong password, is reported as
            ' InvalidPasswordException. The stream is closed either way.
            actualBytes = Packet.ReadAllBytesFromStream(cryptoStream, returnBytes)
        Catch myException As Exception
            Throw New InvalidPasswordException("")
        Finally
            cryptoStream.Close()
        End Try


        If actualBytes = returnBytes.Length Then
            Return returnBytes
        Else
            Dim decryptedData(0 To (actualBytes - 1)) As Byte
            Array.Copy(returnBytes, decryptedData, actualBytes)
            Return decryptedData
        End If

    End Function

#End Region

End Class
