Imports System.Security.Cryptography
Imports System.Text
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.Xml

Namespace UtilSuite

    ' Signatures checked by keys rebuilt from their public part, by other hashes and after a failed try.
    Public Class CryptographyTests

        Private ReadOnly mData As Byte() = Encoding.UTF8.GetBytes("<Estimate Name=""Radar"" />")

        <Fact>
        Public Sub PublicKeysAndOtherHashesVerifyWhatTheKeyPairSigned()
            Dim sha1Hash As Byte() = SHA1.Create().ComputeHash(mData)
            Dim dsa As New DsaKeyPair("signer")
            Dim dsaPublic = DirectCast(KeyBase.KeyFactory("signer", dsa.Timestamp, dsa.ToXmlString(True)), DsaKeyPair)
            Assert.False(dsaPublic.CanSign)
            Assert.True(dsaPublic.Verify(HashAlgorithmEnum.SHA1, sha1Hash, dsa.Sign(HashAlgorithmEnum.SHA1, sha1Hash)))

            Dim md5Hash As Byte() = MD5.Create().ComputeHash(mData)
            Dim rsa As New RsaKeyPair("signer")
            Assert.True(rsa.Verify(HashAlgorithmEnum.MD5, md5Hash, rsa.Sign(HashAlgorithmEnum.MD5, md5Hash)))
        End Sub

        <Fact>
        Public Sub ASignatureStillVerifiesWithItsKeyAfterAnotherKeyFailed()
            Dim key As New RsaKeyPair("signer")
            Dim signature As New EnvelopedSignature(EnvelopedSignature.Sign("<Estimate Name=""Radar"" />", key))
            Assert.False(signature.Verify(New RsaKeyPair("stranger"), True))
            Assert.True(signature.Verify(key, True))
            Assert.True(signature.IsValid)
        End Sub

    End Class

End Namespace
