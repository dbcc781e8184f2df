Imports System.Security.Cryptography

Namespace Cryptography

    Public MustInherit Class AsymmetricKeyPair : Inherits KeyBase

        Protected Sub New(ByVal name As String, ByVal timestamp As DateTime)
            MyBase.New(name, timestamp)
        End Sub

        Public Overrides ReadOnly Property AlgorithmCategory() As String
            Get
                Return "Asymmetric Key Pair Algorithm"
            End Get
        End Property

        ''' <summary>
        ''' Sealed here, so every key pair's parameterless form gives the same result as
        ''' ToXmlString(False).
        ''' </summary>
        Public NotOverridable Overrides Function ToXmlString() As String
            Return ToXmlString(False)
        End Function

    End Class

    ''' <summary>
    ''' Only changes the reported category; everything else is inherited from SymmetricKey.
    ''' </summary>
    Public MustInherit Class HashKey : Inherits SymmetricKey

        Protected Sub New(ByVal name As String, ByVal timestamp As DateTime)
            MyBase.New(name, timestamp)
        End Sub

        Public Overrides ReadOnly Property AlgorithmCategory() As String
            Get
                Return "Keyed Hash Algorithm"
            End Get
        End Property

    End Class

    Public MustInherit Class AuthenticationKey : Inherits KeyBase

        Protected Sub New(ByVal name As String, ByVal timestamp As DateTime)
            MyBase.New(name, timestamp)
        End Sub

        Public Overrides ReadOnly Property AlgorithmCategory() As String
            Get
                Return "Authentication"
            End Get
        End Property

    End Class

#Region "IPasswordKey"

    ''' <summary>
    ''' Holds a password as its only secret. It neither encrypts nor decrypts, since the base
    ''' capability flags stay False.
    ''' </summary>
    <System.Runtime.InteropServices.Guid("6AD75548-8366-469E-B7B6-0F29ADCFDE74"), _
     System.Runtime.InteropServices.ComVisibleAttribute(True)> _
    Public Class PasswordKey : Inherits AuthenticationKey
        Implements IPasswordKey, IAuthenticationPrimitive

        Private mPassword As String

        ''' <summary>
        ''' Uses the current user's name and the present time for the Id parts; the password stays
        ''' Nothing.
        ''' </summary>
        Public Sub New()
            MyBase.New(System.Environment.UserName, DateTime.Now)
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name, DateTime.Now)
        End Sub

        Public Sub New(ByVal name As String, ByVal timestamp As DateTime, ByVal password As String)
            MyBase.New(name, timestamp)
            mPassword = password
        End Sub

        ''' <summary>
        ''' Size is the password's length in characters, or 0 when no password is set.
        ''' </summary>
        Public Overrides ReadOnly Property Size() As Integer
            Get
                If Not mPassword Is Nothing Then Return mPassword.Length
            End Get
        End Property

        ''' <summary>
        ''' Returns the same text whether or not an acronym is requested.
        ''' </summary>
        Public Overrides ReadOnly Property AlgorithmName(ByVal acronym As Boolean) As String Implements IAuthenticationPrimitive.AlgorithmName
            Get
                Return "Password"
            End Get
        End Property

        Public Property Password() As String Implements IPasswordKey.Password
            Get
                Return mPassword
            End Get
            Set(ByVal value As String)
                mPassword = value
            End Set
        End Property

    End Class

#End Region

#Region "IRijndaelKey"

    Public Class RijndaelKey : Inherits SymmetricKey

        ''' <summary>
        ''' KeyFactory matches this element name to build this class, and ToXmlString writes it.
        ''' </summary>
        Private Const XmlElement As String = "AESKeyValue"
        Private Const Xmlns As String = "http://www.aleksey.com/xmlsec/2002#AESKeyValue"

        Private mRijndaelAlgorithm As Rijndael

        ''' <summary>
        ''' mRijndaelAlgorithm must exist before Size is read, because Size returns 0 without it and
        ''' 0 would hit the throw. RijndaelManaged starts at 256 bits, so the check passes and
        ''' GenerateKey fills a fresh random key of that size.
        ''' </summary>
        Public Sub New()
            MyBase.New(System.Environment.UserName, DateTime.Now)
            mRijndaelAlgorithm = New RijndaelManaged

            Select Case Size
                Case 128, 192, 256 : mRijndaelAlgorithm.KeySize = Size
                Case Else : Throw New ArgumentOutOfRangeException("The key size must be 128, 192, or 256 bits.")
            End Select

            mRijndaelAlgorithm.GenerateKey()
        End Sub

        ''' <summary>
        ''' Assigning Key also sets KeySize from the array length, so 16, 24 or 32 bytes give 128,
        ''' 192 or 256 bits. Other lengths make RijndaelManaged throw.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal timestamp As DateTime, ByVal secretKey() As Byte)
            MyBase.New(name, timestamp)
            mRijndaelAlgorithm = New RijndaelManaged
            mRijndaelAlgorithm.Key = secretKey
        End Sub

        Public Sub New(ByVal name As String, ByVal timestamp As DateTime, ByVal xmlKeyValue As String)
            MyBase.New(name, timestamp)

            ' A Nothing result from ToKeyBytes is turned into an exception, so this constructor
            ' never leaves mRijndaelAlgorithm unset.
            Dim secretKey() As Byte = ToKeyBytes(xmlKeyValue, XmlElement, Xmlns)

            If Not secretKey Is Nothing Then
                mRijndaelAlgorithm = New RijndaelManaged
                mRijndaelAlgorithm.Key = secretKey
            Else
                Throw New InvalidOperationException("Unable to extract key")
            End If
        End Sub

        ''' <summary>
        ''' The size is in bits, and it is 0 only when no algorithm object exists.
        ''' </summary>
        Public Overrides ReadOnly Property Size() As Integer
            Get
                If Not mRijndaelAlgorithm Is Nothing Then
                    Return mRijndaelAlgorithm.KeySize
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property CanDecrypt() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property CanEncrypt() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property AlgorithmCategory() As String
            Get
                Return "Symmetric Block Cipher"
            End Get
        End Property

        Public Overrides ReadOnly Property AlgorithmName(ByVal acronym As Boolean) As String
            Get
                Return IIf(acronym, "AES", "Advanced Encryption Standard (Rijndael)")
            End Get
        End Property

        ''' <summary>
        ''' Serializes the raw key bytes under the element and namespace that the XML constructor
        ''' reads back.
        ''' </summary>
        Public Overrides Function ToXmlString() As String
            If Not mRijndaelAlgorithm Is Nothing Then
                Return ToXmlString(mRijndaelAlgorithm.Key, XmlElement, Xmlns)
            End If
        End Function

        Public Overrides Function Encrypt(ByVal plaintextData() As Byte) As Byte()
            If Not mRijndaelAlgorithm Is Nothing Then
                ' The IV is a zero-filled array of BlockSize / 8 bytes, which is 16 for the
                ' default 128-bit block. Decrypt builds the same one, so the two must stay in
                ' step.
                Dim cryptoTransformer As ICryptoTransform = mRijndaelAlgorithm.CreateEncryptor(mRijndaelAlgorithm.Key, New Byte(mRijndaelAlgorithm.BlockSize \ 8 - 1) {})
                Dim stream As New System.IO.MemoryStream
                Dim cryptoStream As New System.Security.Cryptography.CryptoStream(stream, cryptoTransformer, CryptoStreamMode.Write)

                cryptoStream.Write(plaintextData, 0, plaintextData.Length)
                ' FlushFinalBlock writes the padded last block. With the default PKCS7 padding, a
                ' 20-byte input yields 32 bytes, and a 16-byte input also yields 32.
                cryptoStream.FlushFinalBlock()

                Return stream.ToArray
            End If
        End Function

        ''' <summary>
        ''' A wrong key or damaged data normally makes the padding check throw
        ''' CryptographicException during the read.
        ''' </summary>
        Public Overrides Function Decrypt(ByVal encryptedData() As Byte) As Byte()
            If Not mRijndaelAlgorithm Is Nothing Then
                Dim cryptoTransformer As ICryptoTransform = mRijndaelAlgorithm.CreateDecryptor(mRijndaelAlgorithm.Key, New Byte(mRijndaelAlgorithm.BlockSize \ 8 - 1) {})
                Dim stream As New System.IO.MemoryStream(encryptedData)
                Dim cryptoStream As New System.Security.Cryptography.CryptoStream(stream, cryptoTransformer, CryptoStreamMode.Read)

                ' VB sizes the array with upper bound Length, so it has one byte more than the
                ' ciphertext, and unpadded plaintext is never longer than that. A 32-byte
                ' ciphertext holding 20 bytes reads 20, and ReDim trims the array to them.
                Dim plaintextData(encryptedData.Length) As Byte
                Dim byteReadCount As Integer = cryptoStream.Read(plaintextData, 0, plaintextData.Length)
                ReDim Preserve plaintextData(byteReadCount - 1)

                Return plaintextData
            End If
        End Function

    End Class

#End Region

End Namespace
