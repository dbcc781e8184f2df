Imports System.IO
Imports System.Text

''' <summary>
''' Represents a fixed 136-byte ASCII header that precedes a data packet and records its catalog ID,
''' sizes, scheme choices and checksums. BuildTag lays the fields out in a fixed order, as hex
''' digits or padded text, between open and close markers, and Write sends those bytes to a stream.
''' ParseTag reads the same offsets back and rejects any mismatch. A tag can be built from a stream,
''' from a raw byte array, from a catalog ID with default fields, or as a copy of another tag. Sizes
''' and checksums are only stored, never computed, so callers must set them before writing.
''' </summary>
Public Class PacketTag

#Region " Constants used to identify and define the tag and its member data "

    ''' <summary>
    ''' This is the total tag length, 8+4+4+36+16+16+4+4+4+16+16+8 = 136, which matches the offsets
    ''' ParseTag reads; the value is also written into the tag and checked again when parsing.
    ''' </summary>
    Public Const TAG_SIZE As Integer = 136
    ''' <summary>
    ''' These markers bracket the tag; ParseTag fails unless the first and last eight characters
    ''' match them exactly.
    ''' </summary>
    Public Const OPEN_TAG_INDICATOR As String = "@{TRIO@}"
    Public Const CLOSE_TAG_INDICATOR As String = "{@TRIO}@"

#End Region

#Region " Define the member data fields of the tag "

    ''' <summary>
    ''' Version starts at 1 and changes only by parsing a tag or copying another, since its property
    ''' has no setter.
    ''' </summary>
    Private mVersion As Integer = 1
    Private mCatalogID As String = String.Empty
    Private mPacketSize As Long = 0
    Private mContentSize As Long = 0
    Private mEncryptionScheme As EncryptionSchemeEnum = EncryptionSchemeEnum.NoEncryption
    Private mCompressionScheme As CompressionSchemeEnum = CompressionSchemeEnum.Standard
    Private mCheckSumScheme As CheckSumSchemeEnum = CheckSumSchemeEnum.ThirtyTwoBitCRC
    Private mPacketChecksum As Long = 0
    Private mContentChecksum As Long = 0

#End Region

#Region " Defines this object (Construction/Destruction) "

    ''' <summary>
    ''' This constructor needs at least TAG_SIZE bytes between Position and Length, so the stream
    ''' must report both.
    ''' </summary>
    Public Sub New(ByVal source As Stream)
        If (source.Position + PacketTag.TAG_SIZE) > source.Length Then
            Throw New InvalidDataException("Encountered end of stream when reading ACES tag at file position: " & source.Position.ToString)
        End If

        Dim tagData(PacketTag.TAG_SIZE - 1) As Byte
        source.Read(tagData, 0, tagData.Length)

        If Not ParseTag(tagData) Then
            ' The position in this message is taken after the tag bytes were read; for example, a
            ' tag starting at 100 reports position 236.
            Throw New InvalidDataException("Encountered invalid ACES tag at file position: " & source.Position.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Creates a tag with default fields for a new packet; sizes and checksums stay zero until they
    ''' are set.
    ''' </summary>
    Public Sub New(ByVal catalogID As String)
        Me.mCatalogID = catalogID
    End Sub

    ''' <summary>
    ''' The array must hold exactly TAG_SIZE bytes; any other length, or any bad field, throws
    ''' InvalidDataException.
    ''' </summary>
    Public Sub New(ByVal tagBytes() As Byte)
        If Not ParseTag(tagBytes) Then
            Throw New InvalidDataException("Encountered invalid ACES tag")
        End If
    End Sub

    ''' <summary>
    ''' This is a field-by-field copy, including the version that has no public setter.
    ''' </summary>
    Friend Sub New(ByVal source As PacketTag)
        Me.mVersion = source.mVersion
        Me.mCatalogID = source.mCatalogID
        Me.mPacketSize = source.PacketSize
        Me.mContentSize = source.mContentSize
        Me.mEncryptionScheme = source.mEncryptionScheme
        Me.mCompressionScheme = source.mCompressionScheme
        Me.mCheckSumScheme = source.mCheckSumScheme
        Me.mPacketChecksum = source.mPacketChecksum
        Me.mContentChecksum = source.mContentChecksum
    End Sub

#End Region

#Region " Properties (Accessors) to retrieve and set data in the tag "

    Public ReadOnly Property Version() As Integer
        Get
            Return Me.mVersion
        End Get
    End Property

    Public Property CatalogID() As String
        Get
            Return Me.mCatalogID
        End Get

        Set(ByVal value As String)

            Me.mCatalogID = value

        End Set
    End Property

    Public Property PacketSize() As Long
        Get
            Return Me.mPacketSize
        End Get

        Set(ByVal value As Long)
            Me.mPacketSize = value
        End Set
    End Property

    Public Property ContentSize() As Long
        Get
            Return Me.mContentSize
        End Get

        Set(ByVal value As Long)
            Me.mContentSize = value
        End Set
    End Property

    Public Property EncryptionScheme() As EncryptionSchemeEnum
        Get
            Return mEncryptionScheme
        End Get

        Set(ByVal value As EncryptionSchemeEnum)
            mEncryptionScheme = value
        End Set
    End Property

    Public Property CompressionScheme() As CompressionSchemeEnum
        Get
            Return Me.mCompressionScheme
        End Get

        Set(ByVal value As CompressionSchemeEnum)
            Me.mCompressionScheme = value
        End Set
    End Property

    Public Property ChecksumScheme() As CheckSumSchemeEnum
        Get
            Return Me.mCheckSumScheme
        End Get

        Set(ByVal value As CheckSumSchemeEnum)
            Me.mCheckSumScheme = value
        End Set
    End Property

    Public Property PacketChecksum() As Long
        Get
            Return Me.mPacketChecksum
        End Get

        Set(ByVal value As Long)
            Me.mPacketChecksum = value
        End Set
    End Property

    Public Property ContentChecksum() As Long
        Get
            Return Me.mContentChecksum
        End Get

        Set(ByVal value As Long)
            Me.mContentChecksum = value
        End Set
    End Property

#End Region

#Region " Define methods to add and retrieve the header from the data packet "

    ''' <summary>
    ''' This always returns True; stream failures surface as exceptions from target.Write.
    ''' </summary>
    Public Function Write(ByVal target As Stream) As Boolean

        Dim tagData() As Byte = Me.BuildTag()
        target.Write(tagData, 0, tagData.Length)
        Return True

    End Function

#End Region

#Region " Builds and parses the tag "

    ''' <summary>
    ''' Every field must fit its width for the result to be exactly TAG_SIZE bytes, and nothing here
    ''' truncates a value that is too long.
    ''' </summary>
    Friend Function BuildTag() As Byte()

        Dim tagString As New StringBuilder

        ' Build the tag components from the member data to ensure proper ordering
        tagString.Append(PacketTag.OPEN_TAG_INDICATOR)
        ' X4 gives four uppercase hex digits; for example, version 1 becomes "0001" and TAG_SIZE
        ' 136 becomes "0088".
        tagString.Append(String.Format("{0:X4}", Me.mVersion))
        tagString.Append(String.Format("{0:X4}", PacketTag.TAG_SIZE))
        ' {0,36} right-aligns a shorter catalog ID with leading spaces but does not cut a longer
        ' one; ParseTag trims leading spaces, so an ID that begins with spaces loses them on a
        ' round trip.
        tagString.Append(String.Format("{0,36}", Me.mCatalogID))
        ' X16 on a Long gives 16 hex digits; a negative value is written in two's complement, so
        ' -1 becomes FFFFFFFFFFFFFFFF, which Convert.ToInt64 with base 16 reads back as -1.
        tagString.Append(String.Format("{0:X16}", Me.mPacketSize))
        tagString.Append(String.Format("{0:X16}", Me.mContentSize))
        ' Enum fields are written as the hex of their integer value; for example, RIJNDAEL (2)
        ' becomes "0002".
        tagString.Append(String.Format("{0:X4}", CInt(Me.mEncryptionScheme)))
        tagString.Append(String.Format("{0:X4}", CInt(Me.mCompressionScheme)))
        tagString.Append(String.Format("{0:X4}", CInt(Me.mCheckSumScheme)))
        tagString.Append(String.Format("{0:X16}", Me.mPacketChecksum))
        tagString.Append(String.Format("{0:X16}", Me.mContentChecksum))
        tagString.Append(PacketTag.CLOSE_TAG_INDICATOR)

        ' ASCII encoding writes one byte per character, so the byte count equals the string
        ' length; ASCII encoding replaces any character outside ASCII with '?'.
        Return Encoding.ASCII.GetBytes(tagString.ToString())

    End Function

    ''' <summary>
    ''' Each field is read at a fixed offset, and any conversion exception is turned into False.
    ''' </summary>
    Protected Overridable Function ParseTag(ByVal content() As Byte) As Boolean

        If content.Length <> PacketTag.TAG_SIZE Then
            Return False
        End If

        Try
            ' ASCII decoding yields one character per byte, so byte offsets and character offsets
            ' are the same.
            Dim tagChars() As Char = Encoding.ASCII.GetChars(content)
            ' Sequentially pull the fields out of the char array

            ' Open tag string
            Dim openTagString As String = New String(tagChars, 0, 8)
            If openTagString <> OPEN_TAG_INDICATOR Then
                Return False
            End If

            ' Version
            Dim versionString As String = New String(tagChars, 8, 4)
            mVersion = Convert.ToInt32(versionString, 16)

            ' Header size
            Dim headerSizeString As String = New String(tagChars, 12, 4)
            Dim headerSize As Int32 = Convert.ToInt32(headerSizeString, 16)
            ' The embedded size must equal TAG_SIZE, so a tag declaring any other size is rejected
            ' even if its markers match.
            If headerSize <> PacketTag.TAG_SIZE Then
                Return False
            End If

            ' CatalogID
            CatalogID = New String(tagChars, 16, 36).TrimStart(" "c)

            ' Packet size
            Dim packetSizeString As String = New String(tagChars, 52, 16)
            PacketSize = Convert.ToInt64(packetSizeString, 16)

            ' Content size
            Dim contentSizeString As String = New String(tagChars, 68, 16)
            ContentSize = Convert.ToInt64(contentSizeString, 16)

            ' Encryption Scheme
            Dim encryptionSchemeString As String = New String(tagChars, 84, 4)
            ' Enum.Parse reads a numeric string as decimal, not hex: "0002" gives 2, but a value
            ' written as "000A" would throw and the tag would count as invalid. Enum.Parse also
            ' accepts undefined numbers such as "0005".
            EncryptionScheme = CType([Enum].Parse(GetType(EncryptionSchemeEnum), encryptionSchemeString), EncryptionSchemeEnum)

            ' Compression scheme
            Dim compressionSchemeString As String = New String(tagChars, 88, 4)
            CompressionScheme = CType([Enum].Parse(GetType(CompressionSchemeEnum), compressionSchemeString), CompressionSchemeEnum)

            ' Checksum scheme
            Dim checkSumSchemeString As String = New String(tagChars, 92, 4)
            ChecksumScheme = CType([Enum].Parse(GetType(CheckSumSchemeEnum), checkSumSchemeString), CheckSumSchemeEnum)

            ' Packet Checksum
            Dim packetChecksumString As String = New String(tagChars, 96, 16)
            PacketChecksum = Convert.ToInt64(packetChecksumString, 16)

            ' Content Checksum
            Dim contentChecksumString As String = New String(tagChars, 112, 16)
            ContentChecksum = Convert.ToInt64(contentChecksumString, 16)

            ' Close tag string
            Dim closeTagString As String = New String(tagChars, 128, 8)
            ' The close marker is checked only after every field has converted, so a shifted or
            ' damaged tag fails either in a conversion or here.
            If closeTagString <> CLOSE_TAG_INDICATOR Then
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

#End Region

End Class
