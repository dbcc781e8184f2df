Option Compare Text

Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml

Namespace Cryptography

    <System.Runtime.InteropServices.Guid("8C053683-8A5F-4BE5-91D4-29A71A7ECE3B"), _
     System.Runtime.InteropServices.ComVisibleAttribute(True)> _
    Public MustInherit Class KeyBase
        Implements IKeyBase

        ''' <summary>
        ''' Together with mTimestamp, this forms the Id string in name@timestamp form.
        ''' </summary>
        Private mName As String
        ''' <summary>
        ''' Stays MinValue until a constructor sets it, and Id still serializes it.
        ''' </summary>
        Private mTimestamp As DateTime = DateTime.MinValue

        ''' <summary>
        ''' Reads the name@timestamp form that Id produces, splitting at the first '@'. When id is
        ''' empty, has no '@' or starts with '@', both ByRef outputs are left untouched. An
        ''' unreadable timestamp still sets the name but resets timestamp to MinValue.
        ''' </summary>
        Public Shared Sub ParseId(ByVal id As String, ByRef name As String, ByRef timestamp As DateTime)
            If Not id Is Nothing AndAlso id.Length > 0 Then

                Dim i As Integer = id.IndexOf("@")
                If i > 0 Then
                    name = id.Substring(0, i)

                    Try
                        timestamp = System.Xml.XmlConvert.ToDateTime(id.Substring(i + 1), System.Xml.XmlDateTimeSerializationMode.Local)
                    Catch ex As Exception
                        timestamp = DateTime.MinValue
                    End Try
                End If

            End If
        End Sub

        ''' <summary>
        ''' Only KeyName and KeyValue directly under KeyInfo are used; if either occurs more than
        ''' once, the last one wins. Missing parts reach the other overload as Nothing and MinValue.
        ''' Element names compare case-insensitively under Option Compare Text.
        ''' </summary>
        Public Shared Function KeyFactory(ByVal xmlKeyInfo As String) As KeyBase

            Dim keyName As String = Nothing
            Dim timestamp As DateTime = DateTime.MinValue
            Dim keyValue As String = Nothing

            Using e As New Xml.ElementReader(xmlKeyInfo)
                While e.Read
                    If e.ParentElement = "KeyInfo" Then
                        If e.CurrentElement = "KeyName" AndAlso e.NodeType = System.Xml.XmlNodeType.Text Then
                            ParseId(e.Text, keyName, timestamp)

                        ElseIf e.CurrentElement = "KeyValue" AndAlso e.NodeType = System.Xml.XmlNodeType.Element Then
                            keyValue = e.ReadInnerXml
                        End If
                    End If
                End While
            End Using 'dispose of ElementReader
            Return KeyFactory(keyName, timestamp, keyValue)

        End Function

        ''' <summary>
        ''' The first recognized element name chooses the subclass, which receives the whole
        ''' xmlKeyValue string rather than just that element. If no recognized element appears,
        ''' InvalidOperationException is thrown.
        ''' </summary>
        Public Shared Function KeyFactory(ByVal name As String, _
                                          ByVal timestamp As DateTime, _
                                          ByVal xmlKeyValue As String) As KeyBase
            Using reader As New Xml.ElementReader(xmlKeyValue)
                While reader.Read
                    Select Case reader.CurrentElement
                        Case "AESKeyValue" : Return New RijndaelKey(name, timestamp, xmlKeyValue)
                        Case "DSAKeyValue" : Return New DsaKeyPair(name, timestamp, xmlKeyValue)
                        Case "HMACKeyValue" : Return New HmacKey(name, timestamp, xmlKeyValue)
                        Case "RSAKeyValue" : Return New RsaKeyPair(name, timestamp, xmlKeyValue)
                    End Select
                End While
            End Using
            Throw New InvalidOperationException("Error reading xml string")
        End Function

        ''' <summary>
        ''' cap has three slots, one per possible capability, and ReDim trims it to the filled count
        ''' before Join. A key that can encrypt and decrypt gives "E,D" with delimiter ",". With no
        ''' capabilities the function returns Nothing.
        ''' </summary>
        Public Shared Function GetCapabilitiesDescription(ByVal key As KeyBase, ByVal longNames As Boolean, ByVal delimiter As String) As String
            Dim index As Integer = 0
            Dim cap(2) As String

            If key.CanEncrypt Then
                cap(index) = CStr(IIf(longNames, "Encrypt", "E"))
                index += 1
            End If

            If key.CanDecrypt Then
                cap(index) = CStr(IIf(longNames, "Decrypt", "D"))
                index += 1
            End If

            ' Signing keys always add one entry: Sign when CanSign is True, otherwise Verify.
            If TypeOf key Is ISigningKey Then
                If CType(key, ISigningKey).CanSign Then
                    cap(index) = CStr(IIf(longNames, "Sign", "S"))
                Else
                    cap(index) = CStr(IIf(longNames, "Verify", "V"))
                End If
                index += 1
            End If

            If index > 0 Then
                ReDim Preserve cap(index - 1)
                Return Join(cap, delimiter)
            End If
        End Function

#Region " Constructor "

        Protected Sub New(ByVal name As String, ByVal timestamp As DateTime)
            mName = name
            mTimestamp = timestamp
        End Sub

#End Region

        Public MustOverride ReadOnly Property AlgorithmCategory() As String Implements IKeyBase.AlgorithmCategory

        Public MustOverride ReadOnly Property AlgorithmName(ByVal acronym As Boolean) As String

#Region "IKeyBase"

        ''' <summary>
        ''' The inverse of ParseId; XmlConvert writes the timestamp in local-time form so ParseId
        ''' can read it back.
        ''' </summary>
        Public Overridable ReadOnly Property Id() As String Implements IKeyBase.Id
            Get
                Return mName & "@" & System.Xml.XmlConvert.ToString(mTimestamp, System.Xml.XmlDateTimeSerializationMode.Local)
            End Get
        End Property

        Public Property Name() As String Implements IKeyBase.Name
            Get
                Return mName
            End Get
            Set(ByVal value As String)
                mName = value
            End Set
        End Property

        Public ReadOnly Property Timestamp() As DateTime Implements IKeyBase.Timestamp
            Get
                Return mTimestamp
            End Get
        End Property

        Public MustOverride ReadOnly Property Size() As Integer Implements IKeyBase.Size

        ''' <summary>
        ''' Base keys report no encryption or decryption. RijndaelKey overrides these flags together
        ''' with Encrypt and Decrypt.
        ''' </summary>
        Public Overridable ReadOnly Property CanEncrypt() As Boolean Implements IKeyBase.CanEncrypt
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property CanDecrypt() As Boolean Implements IKeyBase.CanDecrypt
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' These members throw NotSupportedException unless a subclass overrides them, so check
        ''' CanEncrypt and CanDecrypt before calling Encrypt or Decrypt.
        ''' </summary>
        Public Overridable Function ToXmlString() As String Implements IKeyBase.ToXmlString
            Throw New NotSupportedException
        End Function

        Public Overridable Function ToXmlString(ByVal [public] As Boolean) As String Implements IKeyBase.ToXmlString
            Throw New NotSupportedException
        End Function

        Public Overridable Function Encrypt(ByVal plaintextData() As Byte) As Byte() Implements IKeyBase.Encrypt
            Throw New NotSupportedException
        End Function

        Public Overridable Function Decrypt(ByVal encryptedData() As Byte) As Byte() Implements IKeyBase.Decrypt
            Throw New NotSupportedException
        End Function

#End Region

        ''' <summary>
        ''' Returns Nothing unless a subclass supplies key info.
        ''' </summary>
        Protected Friend Overridable Function GetXmlKeyInfo() As KeyInfo
            Return Nothing
        End Function

    End Class
End Namespace
