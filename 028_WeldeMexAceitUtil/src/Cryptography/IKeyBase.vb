' A COM-visible dual interface with the members common to keys: a settable name, timestamp,
' category and size, plus XML export and byte-array encryption. CanEncrypt and CanDecrypt report
' capability.
Imports System.Runtime.InteropServices

Namespace Cryptography
  <InterfaceType(ComInterfaceType.InterfaceIsDual), Guid("D34F16C5-68DA-47D8-AA72-9DD03B6ABCFD"), ComVisible(True)> _
  Public Interface IKeyBase

    Property Name() As String

    ReadOnly Property Timestamp() As DateTime

    ReadOnly Property AlgorithmCategory() As String

    ReadOnly Property Size() As Integer

    ReadOnly Property CanEncrypt() As Boolean

    ''' <summary>
    ''' In DsaKeyPair, passing True yields only the public parameters; False includes the private
    ''' ones.
    ''' </summary>
    Function ToXmlString(ByVal [public] As Boolean) As String

    Function Encrypt(ByVal PlaintextData() As Byte) As Byte()

    Function Decrypt(ByVal EncryptedData() As Byte) As Byte()

    ReadOnly Property Id() As String

    ReadOnly Property CanDecrypt() As Boolean

    Function ToXmlString() As String

  End Interface
End Namespace
