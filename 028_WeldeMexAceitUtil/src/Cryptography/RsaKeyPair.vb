Option Compare Text
Option Explicit On
Option Strict On

Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml

Namespace Cryptography

'''Implements the ISigningKey interface to encapsulate RSA
'''authentication and digital signature services provided by the .NET 
'''framework (System.Security.Cryptography).
Public Class RsaKeyPair
    Inherits AsymmetricKeyPair
    Implements ISigningKey

    ' XML dsig algorithm standard for RSA with SHA1 digest.
    Private Const W3cRsaSha1 As String = "http://www.w3.org/2000/09/xmldsig#rsa-sha1"

    ' Once generated, the public and private key values can be retrieved and
    ' stored for later verification and use, or can be retrieved and placed 
    ' into an existing RSA key via <see cref="RSACryptoServiceProvider.ImportParameters">
    ' RSACryptoServiceProvider.ImportParameters</see>.
    Private mRsaAlgorithm As RSACryptoServiceProvider

    ''' <summary>
    ''' True when the key holds private parameters; set by every initializer and reported by
    ''' CanDecrypt. Keys generated here always have them, while keys read from XML have them only if
    ''' the XML carried them.
    ''' </summary>
    Private mHasPrivateParameters As Boolean


#Region "Constructors"

    ''' <summary>
    ''' Creates a new key pair named after the current Windows user and stamped with the current
    ''' local time, using the provider's default key size.
    ''' </summary>
    Public Sub New()
        MyBase.New(System.Environment.UserName, DateTime.Now)
        InitializeRsaAlgorithm()
    End Sub


    ''' <summary>
    ''' size is the key length in bits and is handed directly to RSACryptoServiceProvider, which
    ''' rejects lengths the platform does not support.
    ''' </summary>
    Public Sub New(ByVal size As Integer)
        MyBase.New(System.Environment.UserName, DateTime.Now)
        InitializeRsaAlgorithm(size)
    End Sub


    Public Sub New(ByVal name As String)
        MyBase.New(name, DateTime.Now)
        InitializeRsaAlgorithm()
    End Sub


    Public Sub New(ByVal name As String, ByVal size As Integer)
        MyBase.New(name, DateTime.Now)
        InitializeRsaAlgorithm(size)
    End Sub


    ''' <summary>
    ''' Rebuilds a stored key. The name and timestamp are kept as given, and the content of
    ''' xmlKeyValue decides whether the key can decrypt.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal timestamp As DateTime, ByVal xmlKeyValue As String)
        MyBase.New(name, timestamp)
        InitializeRsaAlgorithm(xmlKeyValue)
    End Sub

#End Region ' Constructors

#Region "IKeyPair Implementation"

    Public Overrides ReadOnly Property Id() As String
        Get
            Return MyBase.Id
        End Get
    End Property


    Public Overrides ReadOnly Property Size() As Integer
        Get
            Return mRsaAlgorithm.KeySize
        End Get
    End Property


    Public Overrides ReadOnly Property CanDecrypt() As Boolean
        Get
            ' False for a key loaded from XML that held only the public part; such a key can still
            ' encrypt and verify.
            Return mHasPrivateParameters
        End Get
    End Property


    Public ReadOnly Property CanSign() As Boolean Implements ISigningKey.CanSign
        Get
            ' Signing needs the private part.
            Return mHasPrivateParameters
        End Get
    End Property


    Public Overrides ReadOnly Property CanEncrypt() As Boolean
        Get
            ' Encryption needs only the public part, which every key built here has.
            Return True
        End Get
    End Property


    Public Overrides ReadOnly Property AlgorithmCategory() As String
        Get
            Return "Public Key Cryptosystem"
        End Get
    End Property

    Public Overloads Overrides ReadOnly Property AlgorithmName( _
            ByVal acronym As Boolean) As String
        Get
            Return CStr(IIf(acronym, "RSA", "Rivest-Shamir-Adleman"))
        End Get
    End Property

    ''' <summary>
    ''' The flag is inverted because RSA.ToXmlString takes includePrivateParameters, so True here
    ''' asks for the public part only. Asking for the private part of a public-only key makes the
    ''' provider throw.
    ''' </summary>
    Public Overloads Overrides Function ToXmlString( _
            ByVal [public] As Boolean) As String
        If mRsaAlgorithm Is Nothing Then
            Return Nothing
        Else
            Return mRsaAlgorithm.ToXmlString(Not [public])
        End If
    End Function


    Public Overrides Function Encrypt( _
            ByVal plaintextData As Byte()) As Byte()
        If mRsaAlgorithm Is Nothing Then
            Return Nothing
        Else
            ' False selects PKCS#1 v1.5 padding rather than OAEP, and Decrypt must make the same
            ' choice. Plaintext is limited to the key size in bytes minus 11, for example 117
            ' bytes for a 1024-bit key.
            Return mRsaAlgorithm.Encrypt(plaintextData, False)
        End If
    End Function


    Public Overrides Function Decrypt( _
            ByVal encryptedData As Byte()) As Byte()
        If mRsaAlgorithm Is Nothing Then
            Return Nothing
        Else
            Return mRsaAlgorithm.Decrypt(encryptedData, False)
        End If
    End Function

#End Region ' IKeyPair Implementation

#Region "ISigningKey Implementation"

    ''' <summary>
    ''' Only SHA1 is accepted; the returned URI names RSA with SHA1 for XML digital signatures.
    ''' </summary>
    Public Function GetXmlSignatureMethod( _
            ByVal hashAlgorithm As HashAlgorithmEnum) As String _
            Implements ISigningKey.GetXmlSignatureMethod
        If hashAlgorithm <> HashAlgorithmEnum.SHA1 Then
            Throw New ArgumentException("algorithm must be SHA1")
        End If
        Return W3cRsaSha1
    End Function

    ''' <summary>
    ''' Checked by type, so any SHA1 implementation passes.
    ''' </summary>
    Public Function GetXmlSignatureMethod( _
            ByVal hashAlgorithm As HashAlgorithm) As String _
            Implements ISigningKey.GetXmlSignatureMethod
        If Not TypeOf hashAlgorithm Is SHA1 Then
            Throw New ArgumentException("algorithm must be SHA1")
        End If
        Return W3cRsaSha1
    End Function


    Public Function Sign( _
            ByVal hashAlgorithm As HashAlgorithmEnum, _
            ByVal hash As Byte()) As Byte() Implements ISigningKey.Sign
        If hashAlgorithm <> HashAlgorithmEnum.SHA1 AndAlso _
                hashAlgorithm <> HashAlgorithmEnum.MD5 Then
            Throw New ArgumentException("algorithm must be MD5 or SHA1")
        End If
        If mRsaAlgorithm Is Nothing Then
            Return Nothing
        Else
            Dim oid As String
            ' The enum member name, for example SHA1, is mapped to its object identifier, which
            ' SignHash needs to encode the digest.
            oid = System.Security.Cryptography.CryptoConfig.MapNameToOID(hashAlgorithm.ToString())
            Return mRsaAlgorithm.SignHash(hash, oid)
        End If
    End Function


    ' Verify a digital signature using RSA.
    Public Function Verify( _
            ByVal hashAlgorithm As HashAlgorithmEnum, _
            ByVal hash As Byte(), _
            ByVal signature As Byte()) As Boolean Implements ISigningKey.Verify
        If hashAlgorithm <> HashAlgorithmEnum.SHA1 AndAlso _
                hashAlgorithm <> HashAlgorithmEnum.MD5 Then
            Throw New ArgumentException("algorithm must be MD5 or SHA1")
        End If
        If mRsaAlgorithm Is Nothing Then
            Return Nothing
        Else
            Dim oid As String
            oid = System.Security.Cryptography.CryptoConfig.MapNameToOID(hashAlgorithm.ToString())
            Return mRsaAlgorithm.VerifyHash(hash, oid, signature)
        End If
    End Function

#End Region ' ISigningKey Implementation

#Region "Helper Functions - Initialization"

    ' Initializes the RSA algorithm object of this key pair with a new 
    ' 1024-bit key pair.
    Private Sub InitializeRsaAlgorithm()
        mRsaAlgorithm = New RSACryptoServiceProvider
        mHasPrivateParameters = True
    End Sub 'InitializeRsaAlgorithm()


    ' Initializes the RSA algorithm object of this key pair with an 
    ' arbitrary-lengthed key pair.
    Private Sub InitializeRsaAlgorithm(ByVal size As Integer)
        mRsaAlgorithm = New RSACryptoServiceProvider(size)
        mHasPrivateParameters = True
    End Sub 'InitializeRsaAlgorithm


    ' Creates an RSA algorithm object based on the provided XML string depicting 
    ' an RSA key.
    Private Sub InitializeRsaAlgorithm(ByVal xmlString As String)
        ' FromXmlString replaces the freshly generated key with the stored one and accepts both
        ' public-only and full key XML.
        mRsaAlgorithm = New RSACryptoServiceProvider
        mRsaAlgorithm.FromXmlString(xmlString)

        ' Attempt to export the key's private parameters.
        Try
            ' The result is discarded; the call is made only to learn whether private parameters
            ' are present.
            mRsaAlgorithm.ExportParameters(True)
            mHasPrivateParameters = True
        Catch e As Exception
            ' By design, if our XML string contains no private key information,
            ' an exception is thrown when attempting to export the key's
            ' private parameters.  Catch this exception and set a flag to 
            ' reflect the fact that no private parameters exist for this key.
            mHasPrivateParameters = False
        End Try
    End Sub

#End Region ' Helper Functions - Initialization

End Class

End Namespace ' WeldeMex.Aceit.Util.Cryptography
