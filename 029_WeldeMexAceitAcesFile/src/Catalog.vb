''' <summary>
''' Holds the index of an archive's packets as a list of CatalogEntry records and moves it to and
''' from XML encoded as UTF-8. WriteXML writes the catalog's PacketTag header carrying the byte
''' length, then the XML. ReadXML reads a header, checks that that many bytes remain, then parses
''' them. SaveToDisk instead hands the bytes and password to a Packet. Entry Status decides what is
''' kept: Deleted entries stay in the list but are left out of counts, sizes, category lists and the
''' XML until RemoveDeletedEntries drops them.
''' </summary>
Public Class Catalog
    Private mID As String = String.Empty
    Private mSourcePath As String = String.Empty
    Private mProtectionLevel As ProtectionLevelEnum = ProtectionLevelEnum.None

#Region "Private Member Variables"

    Private mPassword As String = String.Empty
    Private mEntryList As New List(Of CatalogEntry)
    ''' <summary>
    ''' Header written before the XML. It is created uncompressed and replaced by whatever header
    ''' ReadXML reads.
    ''' </summary>
    Private mCatalogTag As PacketTag = Nothing

#End Region

#Region "Public Methods"

    Public Sub New()
        Me.mID = System.Guid.NewGuid.ToString()
        Me.mCatalogTag = New PacketTag(mID)
        Me.mCatalogTag.CompressionScheme = CompressionSchemeEnum.NoCompression
    End Sub

    ''' <summary>
    ''' Deep copy: the entries and the tag are new objects, so editing the copy leaves the source
    ''' unchanged.
    ''' </summary>
    Friend Sub New(ByVal source As Catalog)
        Me.mID = source.mID
        Me.mSourcePath = source.mSourcePath
        Me.mProtectionLevel = source.mProtectionLevel
        Me.mPassword = source.mPassword
        Me.mEntryList = New List(Of CatalogEntry)
        For Each entry As CatalogEntry In source.mEntryList
            Me.mEntryList.Add(New CatalogEntry(entry))
        Next

        Me.mCatalogTag = New PacketTag(source.mCatalogTag)
    End Sub

    Public ReadOnly Property ID() As String
        Get
            Return Me.mID
        End Get
    End Property

    Public Property SourcePath() As String
        Get
            Return Me.mSourcePath
        End Get
        Set(ByVal value As String)
            Me.mSourcePath = value
        End Set
    End Property

    Public Property ProtectionLevel() As ProtectionLevelEnum
        Get
            Return Me.mProtectionLevel
        End Get
        Set(ByVal value As ProtectionLevelEnum)
            Me.mProtectionLevel = value
        End Set
    End Property

    Public ReadOnly Property IsEncrypted() As Boolean
        Get
            ' Only the UserPassword level counts as encrypted.
            Return Me.mProtectionLevel = ProtectionLevelEnum.UserPassword
        End Get
    End Property

    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property

    ''' <summary>
    ''' Includes Deleted entries, unlike GetFileListByCategory.
    ''' </summary>
    Public Function GetListOfFiles() As List(Of String)
        Dim fileList As New List(Of String)
        For Each myCatalogEntry As CatalogEntry In mEntryList
            fileList.Add(myCatalogEntry.FileName)
        Next

        Return fileList
    End Function

    Public ReadOnly Property PacketCount() As Integer
        Get
            ' Skips Deleted entries, so it equals the number of packet elements GetCatalogString
            ' writes. ParseCatalogData checks that number against the count attribute.
            Dim count As Integer = 0
            For Each entry As CatalogEntry In mEntryList
                If entry.Status <> FileStatusEnum.Deleted Then
                    count += 1
                End If
            Next

            Return count
        End Get
    End Property

    Public ReadOnly Property ContentSize() As Long
        Get
            Dim size As Int64 = 0
            For Each entry As CatalogEntry In mEntryList
                If entry.Status <> FileStatusEnum.Deleted Then
                    size += entry.Size
                End If
            Next

            Return size
        End Get
    End Property

    Public ReadOnly Property PacketList() As List(Of CatalogEntry)
        Get
            ' Returns the live list, not a copy, so changes made through it edit the catalog
            ' directly.
            Return Me.mEntryList
        End Get
    End Property

    Public Function GetFileListByCategory(ByVal category As FileCategoryEnum) As List(Of String)
        Dim fileList As New List(Of String)
        For Each myCatalogEntry As CatalogEntry In mEntryList
            If myCatalogEntry.FileCategory = category AndAlso myCatalogEntry.Status <> FileStatusEnum.Deleted Then
                fileList.Add(myCatalogEntry.FileName)
            End If
        Next

        Return fileList

    End Function

    ''' <summary>
    ''' Linear search over all entries, Deleted ones included. Returns the first match, or Nothing
    ''' if none matches.
    ''' </summary>
    Public Function GetEntry(ByVal fileName As String) As CatalogEntry
        Dim catalogEntryItem As CatalogEntry

        For Each catalogEntryItem In mEntryList
            If catalogEntryItem.FileName = fileName Then
                Return catalogEntryItem
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Rejects a name that is already present even when that entry is marked Deleted. Such a name
    ''' can be re-added only after RemoveDeletedEntries.
    ''' </summary>
    Public Function AddEntry(ByVal newEntry As CatalogEntry) As Boolean
        Dim catalogEntryItem As CatalogEntry

        catalogEntryItem = GetEntry(newEntry.FileName)
        If Not catalogEntryItem Is Nothing Then
            Return False
        End If

        mEntryList.Add(newEntry)
        Return True
    End Function

    Public Sub RemoveDeletedEntries(ByVal isAutoSave As Boolean)
        ' Walks backwards so each removal shifts only entries already visited. Deleted entries
        ' always go. NewFile entries that were never modified go only when this is not an
        ' autosave.
        For index As Integer = mEntryList.Count - 1 To 0 Step -1
            If (mEntryList.Item(index).Status = FileStatusEnum.Deleted) OrElse (mEntryList.Item(index).Status = FileStatusEnum.NewFile AndAlso Not isAutoSave AndAlso mEntryList.Item(index).HasModified = False) Then
                mEntryList.Remove(mEntryList.Item(index))
            End If
        Next
    End Sub

    Public Function SaveToDisk(ByVal filePath As String) As Boolean
        Dim myPacket As Packet
        Dim catalogData As String = GetCatalogString()
        Dim filedata() As Byte = System.Text.Encoding.UTF8.GetBytes(catalogData)

        myPacket = New Packet(Me.mCatalogTag)
        ' A positive result from SetData counts as success.
        Return (myPacket.SetData(filedata, mPassword, filePath) > 0)

    End Function

    ''' <summary>
    ''' Deleted entries also turn Original and come back into counts and XML, so
    ''' RemoveDeletedEntries must run first if they should be dropped.
    ''' </summary>
    Public Sub ResetFileStatus()
        For Each catalogEntryItem As CatalogEntry In mEntryList
            catalogEntryItem.Status = FileStatusEnum.Original
        Next
    End Sub

	Public Function ReadXML(ByVal stream As System.IO.Stream) As Boolean

		Try
			Dim bytesAvailable As Boolean = False

            ' Both checks run before the buffer is allocated, so a truncated stream, or a header
            ' claiming more bytes than remain, returns False instead of reading short. mCatalogTag
            ' is replaced even when the method then fails.
            If (stream.Position + PacketTag.TAG_SIZE) <= stream.Length Then
                mCatalogTag = New PacketTag(stream)
                If Not mCatalogTag Is Nothing Then
                    If (stream.Position + mCatalogTag.PacketSize) <= stream.Length Then
                        bytesAvailable = True
                    End If
                End If
            End If

            If Not bytesAvailable Then
                Return False
            End If

            Dim catalogData As Byte() = New Byte(CInt(mCatalogTag.PacketSize - 1)) {}
			stream.Read(catalogData, 0, catalogData.Length)
            Return ParseCatalogData(catalogData)
        Catch ex As Exception
            Return False
        End Try

	End Function

    Public Function WriteXML(ByVal stream As System.IO.Stream) As Boolean
        Dim catalogData As String = GetCatalogString()
        Dim catalogBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(catalogData)

        ' PacketSize is the UTF-8 byte count, not the character count, so ReadXML reads back
        ' exactly this XML. For example, the text é is one character but two bytes.
        mCatalogTag.PacketSize = catalogBytes.Length
        mCatalogTag.Write(stream)
        stream.Write(catalogBytes, 0, catalogBytes.Length)

        Return True
    End Function

#End Region

#Region "Private Parts"

    Private Function ParseCatalogData(ByVal bytes() As Byte) As Boolean
        Try
            Dim catalogData As String = System.Text.Encoding.UTF8.GetString(bytes)
            Dim document As New System.Xml.XmlDocument
            ' With no resolver, loading fetches no external DTDs or entities.
            document.XmlResolver = Nothing

            document.LoadXml(catalogData)

            Dim mainNode As System.Xml.XmlNode = document.SelectSingleNode("aces_catalog")
            If mainNode Is Nothing Then Return False

            Dim idNode As System.Xml.XmlNode = mainNode.SelectSingleNode("catalog_id")
            If idNode Is Nothing Then Return False

            ' mID and ProtectionLevel are overwritten as they are read, so a later failure leaves
            ' them changed.
            Me.mID = idNode.InnerText

            idNode = mainNode.SelectSingleNode("protection_level")
            If idNode Is Nothing Then Return False

            ' Enum.Parse accepts the numeric text that GetCatalogString writes.
            Me.ProtectionLevel = [Enum].Parse(GetType(ProtectionLevelEnum), idNode.InnerText)

            Dim fileNodes As System.Xml.XmlNode = mainNode.SelectSingleNode("catalog_files")
            If fileNodes Is Nothing Then Return False

            ' A missing or non-numeric count attribute throws, and the method ends in False.
            Dim fileCount As Integer = fileNodes.Attributes("count").Value

            ' The list is cleared before rebuilding. If a CatalogEntry constructor throws on a
            ' packet missing a required child, the list is left partly filled and the method
            ' returns False.
            Me.mEntryList.Clear()

            For Each fileNode As System.Xml.XmlNode In fileNodes.ChildNodes
                If fileNode.Name = "packet" Then
                    Dim newEntry As New CatalogEntry(fileNode)
                    Me.PacketList.Add(newEntry)
                End If
            Next

            ' For example, a count of 3 with only two packet elements returns False, though both
            ' parsed entries stay in the list.
            If fileCount <> Me.mEntryList.Count Then
                Return False
            End If

            Return True

        Catch ex As Exception

        End Try

        Return False
    End Function

    Private Function GetCatalogString() As String
        Dim settings As System.Xml.XmlWriterSettings = New System.Xml.XmlWriterSettings
        settings.Indent = True
        settings.OmitXmlDeclaration = False
        settings.NewLineOnAttributes = True
        Dim sb As New System.Text.StringBuilder()

        Dim xmlWriter As System.Xml.XmlWriter = System.Xml.XmlWriter.Create(sb, settings)
        xmlWriter.WriteStartElement("aces_catalog")

        xmlWriter.WriteElementString("catalog_id", Me.ID)

        xmlWriter.WriteStartElement("protection_level")
        xmlWriter.WriteValue(CInt(Me.ProtectionLevel))
        xmlWriter.WriteEndElement()

        xmlWriter.WriteStartElement("catalog_files")
        ' Worked case: three entries with one Deleted give count="2" and two packet elements,
        ' which matches what ParseCatalogData expects.
        xmlWriter.WriteAttributeString("count", Me.PacketCount.ToString)

        For Each myEntry As CatalogEntry In PacketList
            If myEntry.Status <> FileStatusEnum.Deleted Then
                myEntry.WriteXML(xmlWriter)
            End If
        Next
        xmlWriter.WriteEndElement()

        xmlWriter.WriteEndElement()
        ' Closing flushes the writer into the StringBuilder, so sb must not be read before this.
        xmlWriter.Close()

        Return sb.ToString

    End Function

#End Region

End Class
