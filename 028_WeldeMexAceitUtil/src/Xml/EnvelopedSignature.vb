#If TARGET = "exe" Or TARGET = "library" Then
Imports System.IO
Imports System.Security.Cryptography
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports TUC = WeldeMex.Aceit.Util.Cryptography

Namespace Xml
    ''' <summary>
    ''' Adds and checks a signature held as the last child element named Signature inside the root
    ''' element. The digest covers the rest of the document after canonicalization without comments.
    ''' The signature value is made by the key over that digest.
    ''' </summary>
    Public Class EnvelopedSignature
        Inherits SignatureBase

        Public Shared Function Sign(ByVal xmlString As String, ByVal key As TUC.ISigningKey) As String
            If Not CanSignWith(key) Then
                Throw New InvalidOperationException("The provided key cannot be used for signing")
            End If

            Dim xmlDocument As XmlDocument = New XmlDocument() With {.XmlResolver = Nothing}
            xmlDocument.LoadXml(xmlString)

            ' Only direct children of the root are searched, so a Signature element deeper in the
            ' tree does not count as an existing signature.
            If GetXmlElementByTag(xmlDocument.DocumentElement.ChildNodes, TagName) IsNot Nothing Then
                Throw New InvalidOperationException("The data is already signed")
            End If

            ' False excludes comments, so comments can change without changing the digest.
            ' AnalyzeSignature must use the same transform for the digests to match.
            Dim transform As XmlDsigC14NTransform = New XmlDsigC14NTransform(False)
            transform.LoadInput(xmlDocument)

            Dim digestMethod As String = "http://www.w3.org/2000/09/xmldsig#sha1"
            Dim digestAlgorithm As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
            Dim digestStream As Stream = CType(transform.GetOutput(), Stream)
            Dim digestValue As Byte() = digestAlgorithm.ComputeHash(digestStream)

            Dim xmlSignature As Signature = New Signature()

            With xmlSignature
                .SignedInfo = New SignedInfo()

                With .SignedInfo
                    .CanonicalizationMethod = transform.Algorithm
                    .SignatureMethod = key.GetXmlSignatureMethod(digestAlgorithm)

                    Dim reference As Reference = New Reference()

                    With reference
                        ' An empty Uri refers to the whole containing document. The enveloped
                        ' transform tells a verifier to drop the Signature element before
                        ' digesting, which AnalyzeSignature does by removing it.
                        .Uri = String.Empty
                        .AddTransform(New XmlDsigEnvelopedSignatureTransform(False))
                        .DigestMethod = digestMethod
                        .DigestValue = digestValue
                    End With

                    .AddReference(reference)
                End With

                ' The key signs the document digest computed above rather than the serialized
                ' SignedInfo, and Verify checks against that same digest.
                .SignatureValue = key.Sign(TUC.HashAlgorithmEnum.SHA1, digestValue)

                ' KeyInfo is added only for keys derived from KeyBase; other signing keys produce
                ' a signature without it.
                If TypeOf key Is TUC.KeyBase Then
                    .KeyInfo = DirectCast(key, TUC.KeyBase).GetXmlKeyInfo()
                End If
            End With

            If xmlSignature IsNot Nothing Then
                Dim xmlNode As XmlNode = xmlDocument.ImportNode(xmlSignature.GetXml(), True)
                xmlDocument.DocumentElement.AppendChild(xmlNode)
            End If

            ' Indented output adds whitespace between elements. Sign and AnalyzeSignature both
            ' load with XmlDocument's default of not preserving whitespace, so that whitespace is
            ' dropped again before digesting.
            Dim stringWriter As StringWriter = New StringWriter()
            Dim xmlWriter As XmlTextWriter = New XmlTextWriter(stringWriter)
            xmlWriter.Formatting = Formatting.Indented

            xmlDocument.WriteTo(xmlWriter)

            Return stringWriter.ToString()
        End Function

        '--------------------------------------------------------------------------------
        ' constructor
        Public Sub New(ByVal xmlString As String)
            Me.mSignedContent = xmlString
        End Sub

        '--------------------------------------------------------------------------------
        ' public methods and membervariables
        Public Overrides ReadOnly Property SignedContent() As String
            Get
                Return Me.mSignedContent
            End Get
        End Property

        ''' <summary>
        ''' Digest, Signature and IsConsistent all run AnalyzeSignature on first access and share
        ''' its results. The flag is set first, so if parsing throws, later accesses do not repeat
        ''' the analysis and see Nothing.
        ''' </summary>
        Public ReadOnly Property Digest() As Byte()
            Get
                If Not Me.mIsAnalyzed Then
                    Me.mIsAnalyzed = True
                    AnalyzeSignature()
                End If

                Return Me.mCurrentDigest
            End Get
        End Property

        Private mSignature As Byte()

        Public ReadOnly Property Signature() As Byte()
            Get
                If Not Me.mIsAnalyzed Then
                    Me.mIsAnalyzed = True
                    AnalyzeSignature()
                End If

                Return Me.mSignature
            End Get
        End Property

        '--------------------------------------------------------------------------------
        ' protected methods and membervariables
        Protected Overrides ReadOnly Property IsConsistent() As Boolean
            ' compares the digest value in the signature with the hash value of the contents of the file
            Get
                If Not Me.mIsAnalyzed Then
                    Me.mIsAnalyzed = True
                    AnalyzeSignature()
                End If

                Return Compare.CompareByteArrays(Me.mCurrentDigest, Me.mSavedDigest) = 0
            End Get
        End Property

        Public Overrides Function Verify(ByVal key As TUC.ISigningKey) As Boolean
            If Me.IsConsistent Then
                Try
                    ' Any exception from the key, including a null key, yields False. When the
                    ' content is inconsistent, the function ends without a Return and so also
                    ' gives False.
                    Return key.Verify(TUC.HashAlgorithmEnum.SHA1, Me.mCurrentDigest, Me.mSignature)
                Catch ex As Exception
                    Return False
                End Try
            End If
        End Function

        '--------------------------------------------------------------------------------
        ' private methods and membervariables
        Private mSignedContent As String
        Private mCurrentDigest As Byte()
        Private mSavedDigest As Byte()
        Private mIsAnalyzed As Boolean

        Private Sub AnalyzeSignature()
            Dim xmlDocument As New XmlDocument() With {.XmlResolver = Nothing}

            xmlDocument.LoadXml(Me.mSignedContent)

            ' With no Signature child, all three byte arrays stay Nothing.
            Dim xmlElement As XmlElement = GetXmlElementByTag(xmlDocument.DocumentElement.ChildNodes, TagName)

            If xmlElement IsNot Nothing Then
                ' Removing the signature before digesting mirrors the order in Sign, where the
                ' digest was taken before the signature was appended.
                xmlDocument.DocumentElement.RemoveChild(xmlElement)
                'calculate the digest using the current document, without the signature
                Dim xmlSignature As Signature = New Signature()
                xmlSignature.LoadXml(xmlElement)

                ' Only the first reference is read. Its stored digest is later compared with the
                ' digest recomputed below.
                Dim reference As Reference = CType(xmlSignature.SignedInfo.References(0), Reference)
                Me.mSavedDigest = reference.DigestValue
                Me.mSignature = xmlSignature.SignatureValue

                Dim transform As XmlDsigC14NTransform = New XmlDsigC14NTransform(False)
                transform.LoadInput(xmlDocument)

                Dim digestAlgorithm As SHA1CryptoServiceProvider = New SHA1CryptoServiceProvider()
                Dim digestStream As Stream = CType(transform.GetOutput(), Stream)

                Me.mCurrentDigest = digestAlgorithm.ComputeHash(digestStream)
            End If
        End Sub
    End Class
End Namespace
#End If
