' Serializes symmetric key bytes to and from XML that holds one element with Base64 text. The
' public flag makes no difference, since a symmetric key has no public half and both forms come
' from the parameterless ToXmlString. Derived classes use the two shared helpers as a pair: they
' write a key with ToXmlString(bytes, element, xmlns) and read it back with ToKeyBytes, passing
' the same element name and namespace.
Option Compare Text
Option Explicit On
Option Strict On

Imports System.IO
Imports System.Xml

Imports WeldeMex.Aceit.Util.Xml
Imports System

Namespace Cryptography

''' Abstraction of private keys used in Symmetric Key cryptography.  
Public MustInherit Class SymmetricKey
    Inherits KeyBase

#Region "Constructors"

    Protected Sub New(ByVal name As String, ByVal timestamp As DateTime)
        MyBase.New(name, timestamp)
    End Sub

#End Region ' Constructors

#Region "Properties"

    Public Overrides ReadOnly Property AlgorithmCategory() As String
        Get
            Return "Symmetric Key Algorithm"
        End Get
    End Property

#End Region ' Properties

#Region "Xml Serialization"

    ''' Represents a public key as an XML string.
    Public NotOverridable Overrides Function ToXmlString(ByVal [public] As Boolean) As String
        Return ToXmlString()
    End Function

    ''' <summary>
    ''' A null byte array gives Nothing. Otherwise bytes {1, 2, 3} under element "Key" become a Key
    ''' element in the given namespace whose text is "AQID".
    ''' </summary>
    Protected Overloads Shared Function ToXmlString(ByVal keyBytes As Byte(), ByVal element As String, ByVal xmlns As String) As String
        If keyBytes Is Nothing Then
            Return Nothing
        Else
            Dim writer As StringWriter = New StringWriter
            Dim xmlWriter As XmlTextWriter = New XmlTextWriter(writer)
            xmlWriter.Formatting = Formatting.Indented
            xmlWriter.WriteStartElement(element, xmlns)
            xmlWriter.WriteString(System.Convert.ToBase64String(keyBytes))
            xmlWriter.WriteEndElement()
            Return writer.ToString
        End If
    End Function


    ''' <summary>
    ''' Takes the Base64 text that first follows an element with the given name and namespace and
    ''' returns its decoded bytes. It returns Nothing if no element matches or if reading or
    ''' decoding throws.
    ''' </summary>
    Protected Shared Function ToKeyBytes( _
            ByVal xmlString As String, _
            ByVal element As String, _
            ByVal xmlns As String) As Byte()
        Dim reader As ElementReader = New ElementReader(xmlString)
        Try
            Dim inKeyElement As Boolean = False
            Do While reader.Read
                If reader.NodeType = XmlNodeType.Element Then
                    ' Because of Option Compare Text, these string comparisons ignore case. The
                    ' namespace is the element's: its text node carries none.
                    inKeyElement = reader.CurrentElement = element AndAlso reader.Namespace = xmlns
                ElseIf reader.NodeType = XmlNodeType.Text AndAlso inKeyElement Then
                    Return System.Convert.FromBase64String(reader.Text)
                End If
            Loop
        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally also runs on the early Return inside the loop, so the reader is disposed on
            ' every path.
            If Not reader Is Nothing Then
                reader.Dispose()
            End If
        End Try
        Return Nothing
    End Function

#End Region ' Xml Serialization

End Class ' SymmetricKey

End Namespace ' WeldeMex.Aceit.Util.Cryptography
