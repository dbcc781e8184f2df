Imports System.Security.Cryptography
Imports System.Text
Imports WeldeMex.Aceit.Util.Cryptography
Imports WeldeMex.Aceit.Util.Xml

Namespace UtilSuite

    ' Signatures checked by keys rebuilt from their public part, by other hashes and after a failed try;
    ' data decrypted by a key rebuilt from its XML.
    Public Class CryptographyTests

        ''' <summary>
        ''' The same UTF-8 bytes are hashed for both the DSA and the RSA checks.
        ''' </summary>
        Private ReadOnly mData As Byte() = Encoding.UTF8.GetBytes("<Estimate Name=""Radar"" />")

        <Fact>
        Public Sub PublicKeysAndOtherHashesVerifyWhatTheKeyPairSigned()
            Dim sha1Hash As Byte() = SHA1.Create().ComputeHash(mData)
            Dim dsa As New DsaKeyPair("signer")
            ' The key is rebuilt from the pair's name, timestamp and XML. The rebuilt key cannot
            ' sign, yet it verifies the original pair's SHA1 signature.
            Dim dsaPublic = DirectCast(KeyBase.KeyFactory("signer", dsa.Timestamp, dsa.ToXmlString(True)), DsaKeyPair)
            Assert.False(dsaPublic.CanSign)
            Assert.True(dsaPublic.Verify(HashAlgorithmEnum.SHA1, sha1Hash, dsa.Sign(HashAlgorithmEnum.SHA1, sha1Hash)))

            Dim md5Hash As Byte() = MD5.Create().ComputeHash(mData)
            Dim rsa As New RsaKeyPair("signer")
            ' One RSA pair both signs and verifies an MD5 hash.
            Assert.True(rsa.Verify(HashAlgorithmEnum.MD5, md5Hash, rsa.Sign(HashAlgorithmEnum.MD5, md5Hash)))
        End Sub

        <Fact>
        Public Sub ASignatureStillVerifiesWithItsKeyAfterAnotherKeyFailed()
            Dim key As New RsaKeyPair("signer")
            ' Sign returns the signed XML text, which is wrapped to be checked.
            Dim signature As New EnvelopedSignature(EnvelopedSignature.Sign("<Estimate Name=""Radar"" />", key))
            Assert.False(signature.Verify(New RsaKeyPair("stranger"), True))
            ' A failed check with another key leaves nothing behind, so the signing key still
            ' verifies the same signature.
            Assert.True(signature.Verify(key, True))
            ' IsValid reflects the successful check just made.
            Assert.True(signature.IsValid)
        End Sub

        <Fact>
        Public Sub AKeyRebuiltFromItsXmlDecryptsWhatItEncrypted()
            ' The key is the 32 ASCII bytes of this text.
            Dim key As New RijndaelKey("vault", Date.Now, Encoding.ASCII.GetBytes("k3y-for-the-vault-of-32-bytes-!!"))
            Dim secret As Byte() = key.Encrypt(Encoding.UTF8.GetBytes("Radar: labour 1200 h at 95.50"))
            ' The key is rebuilt from its name, timestamp and XML, and the copy decrypts what the
            ' original encrypted.
            Dim again = KeyBase.KeyFactory("vault", key.Timestamp, key.ToXmlString())
            Assert.Equal("Radar: labour 1200 h at 95.50", Encoding.UTF8.GetString(again.Decrypt(secret)))
        End Sub

    End Class

End Namespace
