' Wraps a DSACryptoServiceProvider as an AsymmetricKeyPair that also implements ISigningKey. Four
' constructors generate a fresh key at the provider's default size or a given one, named after the
' current user name unless a name is given, and stamped with the current time. The fifth rebuilds
' a key from XML with a supplied name and timestamp. Whether private parameters are present is
' fixed at construction and drives CanSign, while signing, verifying and the XML-DSig method name
' accept only SHA1.
Option Strict On
Imports System.Security.Cryptography

Namespace Cryptography
  Public Class DsaKeyPair
    Inherits AsymmetricKeyPair
    Implements ISigningKey

#Region " Instance Fields "
    ' XML dsig algorithm standard for DSA with SHA1 digest.
    Private Const W3cDsaSha1 As String = "http://www.w3.org/2000/09/xmldsig#dsa-sha1"
    Private mDsaAlgorithm As DSACryptoServiceProvider
    ''' <summary>
    ''' True for freshly generated keys; for XML imports, true only if the XML carried private
    ''' parameters.
    ''' </summary>
    Private mHasPrivateParameters As Boolean
#End Region

#Region " Constructors "
    Public Sub New()
      MyBase.New(System.Environment.UserName, Date.Now)

      Me.mDsaAlgorithm = New DSACryptoServiceProvider
      Me.mHasPrivateParameters = True
    End Sub

    Public Sub New(ByVal size As Integer)
      MyBase.New(System.Environment.UserName, Date.Now)

      Me.mDsaAlgorithm = New DSACryptoServiceProvider(size)
      Me.mHasPrivateParameters = True
    End Sub

    Public Sub New(ByVal name As String)
      MyBase.New(name, Date.Now)

      Me.mDsaAlgorithm = New DSACryptoServiceProvider
      Me.mHasPrivateParameters = True
    End Sub

    Public Sub New(ByVal name As String, ByVal size As Integer)
      MyBase.New(name, Date.Now)

      Me.mDsaAlgorithm = New DSACryptoServiceProvider(size)
      Me.mHasPrivateParameters = True
    End Sub

    Public Sub New(ByVal name As String, ByVal timestamp As Date, ByVal xmlKeyValue As String)
      MyBase.New(name, timestamp)

      Me.mDsaAlgorithm = New DSACryptoServiceProvider
      Me.mDsaAlgorithm.FromXmlString(xmlKeyValue)

      ' PublicOnly is True when the XML held only public parameters, so such a key reports CanSign
      ' False but can still Verify.
      Me.mHasPrivateParameters = Not Me.mDsaAlgorithm.PublicOnly
    End Sub
#End Region

#Region " Properties "
    Public Overrides ReadOnly Property AlgorithmCategory() As String
      Get
        Return "Digital Sigtature Standard"
      End Get
    End Property

    Public Overrides ReadOnly Property AlgorithmName(ByVal acronym As Boolean) As String
      Get
        ' IIf returns Object and evaluates both arguments, hence the CStr; True gives DSA and
        ' False gives the full name.
        Return CStr(IIf(acronym, "DSA", "Digital Signature Algorithm"))
      End Get
    End Property

    Public Overrides ReadOnly Property Id() As String
      Get
        Return MyBase.Id
      End Get
    End Property

    Public ReadOnly Property CanSign() As Boolean Implements ISigningKey.CanSign
      Get
        Return Me.mHasPrivateParameters
      End Get
    End Property

    ''' <summary>
    ''' Key size in bits, as reported by the provider.
    ''' </summary>
    Public Overrides ReadOnly Property Size() As Integer
      Get
        Return Me.mDsaAlgorithm.KeySize
      End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' The flag is negated because the provider's argument means include private parameters, so
    ''' ToXmlString(True) exports only public parameters. Without a provider the function falls
    ''' through and returns Nothing.
    ''' </summary>
    Public Overrides Function ToXmlString(ByVal [public] As Boolean) As String
      If Me.mDsaAlgorithm IsNot Nothing Then Return Me.mDsaAlgorithm.ToXmlString(Not [public])
    End Function
#End Region

#Region " ISigningKey Implementation "
    Public Function GetXmlSignatureMethod(ByVal hashAlgorithm As HashAlgorithmEnum) As String Implements ISigningKey.GetXmlSignatureMethod
      If hashAlgorithm <> HashAlgorithmEnum.SHA1 Then Throw New ArgumentException("algorithm must be SHA1")

      Return W3cDsaSha1
    End Function

    Public Function GetXmlSignatureMethod(ByVal hashAlgorithm As HashAlgorithm) As String Implements ISigningKey.GetXmlSignatureMethod
      ' Any SHA1-derived instance passes; Nothing fails the TypeOf test and therefore throws.
      If TypeOf hashAlgorithm IsNot SHA1 Then Throw New ArgumentException("algorithm must be SHA1")

      Return W3cDsaSha1
    End Function

    ''' <summary>
    ''' The hash must already be the digest, not the raw data, because it goes straight to
    ''' CreateSignature; a non-SHA1 request throws before any signing.
    ''' </summary>
    Public Overloads Function Sign(ByVal hashAlgorithm As HashAlgorithmEnum, ByVal hash() As Byte) As Byte() Implements ISigningKey.Sign
      If hashAlgorithm <> HashAlgorithmEnum.SHA1 Then Throw New ArgumentException("hash algorithm must be SHA1")

      If Me.mDsaAlgorithm IsNot Nothing Then Return Me.mDsaAlgorithm.CreateSignature(hash)
    End Function

    Public Overloads Function Verify(ByVal hashAlgorithm As HashAlgorithmEnum, ByVal hash() As Byte, ByVal signature() As Byte) As Boolean Implements ISigningKey.Verify
      If hashAlgorithm <> HashAlgorithmEnum.SHA1 Then Throw New ArgumentException("hash algorithm must be SHA1")

      If Me.mDsaAlgorithm IsNot Nothing Then Return Me.mDsaAlgorithm.VerifySignature(hash, signature)
    End Function
#End Region
  End Class
End Namespace
