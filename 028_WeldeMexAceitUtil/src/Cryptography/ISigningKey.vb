' Extends IKeyBase with signatures: CanSign reports whether signing is possible,
' GetXmlSignatureMethod maps a hash choice to an XML-DSig URI, and Sign and Verify work on a hash.
Option Strict On
Imports System.Security.Cryptography

Namespace Cryptography
  Public Interface ISigningKey
    Inherits IKeyBase

#Region " Digital Signatures "
    ReadOnly Property CanSign() As Boolean

    Function GetXmlSignatureMethod(ByVal hashAlgorithm As HashAlgorithm) As String

    Function GetXmlSignatureMethod(ByVal hashAlgorithm As HashAlgorithmEnum) As String

    Function Sign(ByVal hashAlgorithm As HashAlgorithmEnum, ByVal hash() As Byte) As Byte()

    Function Verify(ByVal hashAlgorithm As HashAlgorithmEnum, ByVal hash() As Byte, ByVal signature() As Byte) As Boolean

#End Region

  End Interface
End Namespace
