' Represents a named, timestamped HMAC-SHA1 secret that can sign and verify data and can be
' written to or read from an XML key-value string through the SymmetricKey helpers. Constructors
' either let HMACSHA1 generate a random secret, take raw secret bytes, or parse them from XML, and
' each path either sets the HMAC instance or throws. Sign and Verify accept only SHA1 and run the
' HMAC over the supplied hash bytes, so a signature is the HMAC of a digest rather than of the
' original data.
Option Compare Text

Imports System.Security
Imports System.Security.Cryptography
Imports System.Xml
Imports WeldeMex.Aceit.Util.Cryptography


Namespace Cryptography

Public Class HmacKey

    Inherits HashKey

    Implements ISigningKey

    ' XML dsig algorithm standard for HMAC with SHA1 digest.
    Private Const W3cHmacSha1 As String = "http://www.w3.org/2000/09/xmldsig#hmac-sha1"
    ''' <summary>
    ''' Element name and namespace are passed to SymmetricKey both when writing and when parsing, so
    ''' the two must stay in step for a written key to read back.
    ''' </summary>
    Private Const XmlElement As String = "HMACKeyValue"
    Private Const Xmlns As String = "http://www.aleksey.com/xmlsec/2002#HMACKeyValue"

    Private mHmacAlgorithm As HMAC

#Region " Public Constructors "

    Public Sub New()
        ' Without a name the key is labelled with the current user name and stamped with the local
        ' time of creation.
        MyBase.New(System.Environment.UserName, DateTime.Now)

        ' The parameterless HMACSHA1 constructor fills Key with random bytes, so each key built
        ' this way is a fresh secret.
        Me.mHmacAlgorithm = New HMACSHA1()
    End Sub

    Public Sub New(ByVal name As String)
        MyBase.New(name, DateTime.Now)

        Me.mHmacAlgorithm = New HMACSHA1()
    End Sub

    Public Sub New(ByVal name As String, ByVal timestamp As DateTime, ByVal secretKey() As Byte)
        MyBase.New(name, timestamp)

        Me.mHmacAlgorithm = New HMACSHA1(secretKey)
    End Sub

    Public Sub New(ByVal name As String, ByVal timestamp As DateTime, ByVal xmlKeyValue As String)
        MyBase.New(name, timestamp)

        Dim secretKey As Byte()

        secretKey = WeldeMex.Aceit.Util.Cryptography.SymmetricKey.ToKeyBytes( _
            xmlKeyValue, Me.XmlElement, Me.Xmlns)

        ' A Nothing result from ToKeyBytes means the XML held no usable key; throwing here keeps
        ' the instance from existing with no HMAC algorithm.
        If Not secretKey Is Nothing Then
            Me.mHmacAlgorithm = New HMACSHA1(secretKey)
        Else
            Throw New InvalidOperationException("Unable to extract key")
        End If

    End Sub

#End Region

#Region " Public Instance Properties "

    Public Overrides ReadOnly Property Id() As String
        Get
            Return MyBase.Id
        End Get
    End Property

    Public Overrides ReadOnly Property Size() As Integer
        Get
            If Not mHmacAlgorithm Is Nothing Then
                ' Reported in bits from the secret length: a 20-byte key gives 160.
                Return mHmacAlgorithm.Key.Length * 8
            End If
        End Get
    End Property

    Public ReadOnly Property CanSign() As Boolean Implements ISigningKey.CanSign
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AlgorithmName(ByVal acronym As Boolean) As String
        Get
            Return IIf(acronym, "HMAC", "Hashed Message Authentication Code")
        End Get
    End Property

#End Region

#Region " Public Instance Methods "

    Public Overrides Function ToXmlString() As String
        If Not mHmacAlgorithm Is Nothing Then
            Return WeldeMex.Aceit.Util.Cryptography.SymmetricKey.ToXmlString( _
                mHmacAlgorithm.Key, Me.XmlElement, Me.Xmlns)
        End If
    End Function

    Public Function GetXmlSignatureMethod(ByVal hashAlgorithm As HashAlgorithmEnum) As String Implements ISigningKey.GetXmlSignatureMethod
        If hashAlgorithm <> HashAlgorithmEnum.SHA1 Then
            Throw New ArgumentException("algorithm must be SHA1")
        End If

        Return W3cHmacSha1
    End Function

    Public Function GetXmlSignatureMethod(ByVal hashAlgorithm As HashAlgorithm) As String Implements ISigningKey.GetXmlSignatureMethod
        ' Any SHA1-derived implementation passes this check; other digests are refused because the
        ' only signature method identifier available here is HMAC-SHA1.
        If Not TypeOf hashAlgorithm Is SHA1 Then
            Throw New ArgumentException("algorithm must be SHA1")
        End If

        Return W3cHmacSha1
    End Function

    Public Function Sign(ByVal hashAlgorithm As HashAlgorithmEnum, ByVal hash() As Byte) As Byte() Implements ISigningKey.Sign
        If hashAlgorithm <> HashAlgorithmEnum.SHA1 Then
            Throw New ArgumentException("hash algorithm must be SHA1")
        End If

        If Not mHmacAlgorithm Is Nothing Then
            ' The caller's hash bytes are the HMAC message, keyed by the stored secret.
            Return mHmacAlgorithm.ComputeHash(hash)
        End If
    End Function

    Public Function Verify(ByVal hashAlgorithm As HashAlgorithmEnum, ByVal hash() As Byte, ByVal signature() As Byte) As Boolean Implements ISigningKey.Verify
        If hashAlgorithm <> HashAlgorithmEnum.SHA1 Then
            Throw New ArgumentException("hash algorithm must be SHA1")
        End If

        If Not mHmacAlgorithm Is Nothing Then
            ' Verification recomputes the HMAC over the same bytes and counts it valid only when
            ' CompareByteArrays returns 0 against the supplied signature.
            Return (Compare.CompareByteArrays(mHmacAlgorithm.ComputeHash(hash), signature) = 0)
        End If

    End Function

#End Region

End Class

End Namespace
