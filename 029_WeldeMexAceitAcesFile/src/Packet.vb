Imports System.IO


Public Class Packet
    Public Shared Function ReadAllBytesFromStream(ByVal stream As System.IO.Stream, _
                                                  ByVal buffer As Byte()) As Integer

        Dim i As Integer = 0
        Dim read As Integer = 0
        Dim total As Integer = 0
        ' Try to read as much as will fit in the buffer.
        ' This may take several iterations.
        Do Until (i >= buffer.Length)
            ' Since the read operation doesn't have to read enough 
            ' bytes to fill the buffer, we have to check the return 
            ' value to find out how many bytes were read.
            read = stream.Read(buffer, i, Math.Min(100, buffer.Length - i))
            If read = 0 Then Exit Do
            i += read
            total += read
        Loop
        Return total
    End Function


#Region " Defines the data and functions used to manage the pieces of data added to the ACES file "

    Private mTag As PacketTag = Nothing

#End Region

#Region " Construction / destruction "

    Public Sub New()
    End Sub

    Public Sub New(ByVal catalogID As String)
        Me.Tag = New PacketTag(catalogID)
    End Sub

    Public Sub New(ByVal tag As PacketTag)
        Me.Tag = tag
    End Sub

    Public Sub New(ByVal source As System.IO.Stream)
        mTag = New PacketTag(source)
    End Sub

#End Region

#Region " Basic packet content access methods "

    Public Property Tag() As PacketTag
        Get
            Return mTag
        End Get
        Set(value As PacketTag)
            mTag = value
        End Set
    End Property

    Public Function ExtractData(ByVal bytes As Byte(), _
                                ByVal password As String) As Byte()

        If mTag Is Nothing Then
            If bytes.Length < PacketTag.TAG_SIZE Then
                Return Nothing
            Else
                Dim tagBytes(PacketTag.TAG_SIZE - 1) As Byte
                System.Array.Copy(bytes, tagBytes, tagBytes.Length)
                mTag = New PacketTag(tagBytes)

                If (mTag Is Nothing OrElse bytes.Length <> (mTag.PacketSize + PacketTag.TAG_SIZE)) Then
                    Return Nothing
                End If
            End If
        End If

        If mTag.PacketSize < 0 OrElse mTag.PacketSize > CLng(bytes.Length) - PacketTag.TAG_SIZE Then
            Return Nothing
        End If

        Dim packetData(CInt(Tag.PacketSize - 1)) As Byte

        ' Pull the packet data out of the stream and check the checksum
        System.Array.Copy(bytes, PacketTag.TAG_SIZE, packetData, 0, packetData.Length)

        ' always use CRCs for the packet content
        Dim checksumFilter As New ChecksumFilter(CheckSumSchemeEnum.ThirtyTwoBitCRC)

        If (checksumFilter.GetChecksum(packetData) <> Tag.PacketChecksum) Then
            Return Nothing
        End If

        ' Initialize the output buffer with the content data (no longer compressed and encryted - if necessary)
        Dim contentData() As Byte = packetData

        ' Start the reverse process by decrypting the packet data from the file if necessary
        If mTag.EncryptionScheme <> EncryptionSchemeEnum.NoEncryption AndAlso _
            password <> String.Empty Then

            Try
                Dim encFilter As New EncryptionFilter(mTag.EncryptionScheme, password)
                contentData = encFilter.Decrypt(contentData)
            Catch ex As Exception
                Throw New Exception("Invalid password.")
            End Try

        End If

        ' Decompress the data if necessary
        If Tag.CompressionScheme = CompressionSchemeEnum.Standard Then
            contentData = CompressionFilter.Decompress(contentData, Tag.ContentSize)

            If contentData Is Nothing Then
                Return Nothing
            End If
        End If

        ' finally, check the content checksum
        If Tag.ContentChecksum = New ChecksumFilter(mTag.ChecksumScheme).GetChecksum(contentData) Then
            Return contentData
        Else
            Return Nothing
        End If

    End Function

    Public Function SetData(ByVal packetData As Byte(), _
                             ByVal password As String, _
                             ByVal filePath As String) As Long

        ' Set up the packet tag contentsize and checksum data and
        ' initialize the data to be written to the file to the packet content
        mTag.ContentSize = packetData.Length

        ' Setup checksum for content data and compress the content if necessary
        Dim checksumFilter As New ChecksumFilter(mTag.ChecksumScheme)
        mTag.ContentChecksum = checksumFilter.GetChecksum(packetData)

        If mTag.CompressionScheme = CompressionSchemeEnum.Standard Then
            packetData = CompressionFilter.Compress(packetData)
        End If

        If mTag.EncryptionScheme <> EncryptionSchemeEnum.NoEncryption AndAlso _
            password <> String.Empty Then

            Try
                Dim encFilter As New EncryptionFilter(mTag.EncryptionScheme, password)
                packetData = encFilter.Encrypt(packetData)
            Catch ex As Exception
                Throw New InvalidPasswordException(ex.Message)
            End Try

        End If

        ' Set up the checksum data for the packet content and the packet size now that we're done
        ' modifying the data (encryption, compression)
        mTag.PacketChecksum = New ChecksumFilter(CheckSumSchemeEnum.ThirtyTwoBitCRC).GetChecksum(packetData)
        mTag.PacketSize = packetData.Length

        ' Now write the tag and packet to the file
        Using targetStream As New FileStream(filePath, FileMode.Create)
            mTag.Write(targetStream)
            targetStream.Write(packetData, 0, packetData.Length)
            SetData = targetStream.Length
        End Using

    End Function

    Public Function ResetData(ByVal bytes As Byte(), _
                              ByVal oldPassword As String, _
                              ByVal newEncryptionScheme As EncryptionSchemeEnum, _
                              ByVal newPassword As String, _
                              ByVal filePath As String) As Long

        If bytes.Length < PacketTag.TAG_SIZE Then
            Return -1
        End If

        If mTag Is Nothing Then
            Dim tagBytes(PacketTag.TAG_SIZE - 1) As Byte
            System.Array.Copy(bytes, tagBytes, tagBytes.Length)
            mTag = New PacketTag(tagBytes)
        End If

        If mTag Is Nothing OrElse bytes.Length <> (mTag.PacketSize + PacketTag.TAG_SIZE) Then
            Return -1
        End If

        Dim packetData(CInt(Tag.PacketSize - 1)) As Byte

        ' Pull the packet data out of the stream and check the checksum
        System.Array.Copy(bytes, PacketTag.TAG_SIZE, packetData, 0, packetData.Length)

        ' always use CRCs for the packet content
        Dim checksumFilter As New ChecksumFilter(CheckSumSchemeEnum.ThirtyTwoBitCRC)

        If (checksumFilter.GetChecksum(packetData) <> Tag.PacketChecksum) Then
            Return -1
        End If

        ' Initialize the output buffer with the content data (no longer compressed and encryted - if necessary)
        Dim contentData() As Byte = packetData

        ' decrypt with the old algorithm/password if necessary
        Try
            If mTag.EncryptionScheme <> EncryptionSchemeEnum.NoEncryption AndAlso _
                oldPassword = String.Empty AndAlso _
                (newEncryptionScheme <> mTag.EncryptionScheme OrElse newPassword <> String.Empty) Then
                Return -1
            End If

            If mTag.EncryptionScheme <> EncryptionSchemeEnum.NoEncryption AndAlso _
                oldPassword <> String.Empty Then

                Dim encFilter As New EncryptionFilter(mTag.EncryptionScheme, oldPassword)
                contentData = encFilter.Decrypt(contentData)
            End If

            ' encrypt with the new algorithm/password if necessary
            If newEncryptionScheme <> EncryptionSchemeEnum.NoEncryption AndAlso _
                newPassword <> String.Empty Then

                Dim encFilter As New EncryptionFilter(newEncryptionScheme, newPassword)
                contentData = encFilter.Encrypt(contentData)
            End If

            mTag.EncryptionScheme = newEncryptionScheme
        Catch ex As Exception
            Return -1
        End Try

        ' Set up the checksum data for the packet content and the packet size now that we're done
        ' modifying the data (encryption, compression)
        mTag.PacketChecksum = checksumFilter.GetChecksum(contentData)
        mTag.PacketSize = contentData.Length

        ' Now write the tag and packet to the file
        Using targetStream As New FileStream(filePath, FileMode.Create)
            mTag.Write(targetStream)
            targetStream.Write(contentData, 0, contentData.Length)
            ResetData = targetStream.Length
        End Using

    End Function

#End Region

End Class
