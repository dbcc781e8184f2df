''' <summary>
''' Describes one packet in the catalog: its id, name, position value, size, category and status,
''' plus two flags kept only in memory. Entries come from the category constructor for new files,
''' from a packet XML element written by WriteXML, or as copies. The XML round trip keeps the six
''' stored fields and always resets IsLastAutoSave and HasModified to False.
''' </summary>
Public Class CatalogEntry
    Private mCatalogID As String
    Private mFileName As String
    Private mFileCategory As FileCategoryEnum
    Private mSize As Int64 = 0
    Private mStartIndex As Int64 = 0
    Private mStatus As FileStatusEnum = FileStatusEnum.NewFile
    Private mIsLastAutoSave As Boolean = False
    Private mHasModified As Boolean = False

    ''' <summary>
    ''' A new entry takes a fresh GUID as both its id and its name until FileName is set.
    ''' </summary>
    Public Sub New(ByVal typeOfFile As FileCategoryEnum)
        mCatalogID = System.Guid.NewGuid.ToString()
        mFileName = mCatalogID
        mFileCategory = typeOfFile
        Me.mStatus = FileStatusEnum.NewFile
        Me.mIsLastAutoSave = False
        Me.mHasModified = False
    End Sub


    ''' <summary>
    ''' Each required child that is missing throws InvalidDataException, which ParseCatalogData
    ''' catches. start_index and size come from InnerText by implicit conversion, so non-numeric
    ''' text throws as well.
    ''' </summary>
    Public Sub New(ByVal myNode As System.Xml.XmlNode)
        Dim childNode As System.Xml.XmlNode

        childNode = myNode.SelectSingleNode("id")
        If childNode Is Nothing Then Throw New System.IO.InvalidDataException("ID not found for file catalog entry.")
        Me.CatalogID = childNode.InnerText

        childNode = myNode.SelectSingleNode("name")
        If childNode Is Nothing Then Throw New System.IO.InvalidDataException("Name not found for file catalog entry.")
        mFileName = childNode.InnerText

        childNode = myNode.SelectSingleNode("start_index")
        If childNode Is Nothing Then Throw New System.IO.InvalidDataException("Start index not found for file catalog entry.")
        Me.mStartIndex = childNode.InnerText

        childNode = myNode.SelectSingleNode("size")
        If childNode Is Nothing Then Throw New System.IO.InvalidDataException("Size not found for file catalog entry.")
        Me.mSize = childNode.InnerText

        childNode = myNode.SelectSingleNode("file_category")
        If childNode Is Nothing Then Throw New System.IO.InvalidDataException("File category not found for file catalog entry.")
        ' Category and status are stored as integers, which Enum.Parse reads back.
        mFileCategory = [Enum].Parse(GetType(FileCategoryEnum), childNode.InnerText)

        childNode = myNode.SelectSingleNode("file_status")
        ' file_status is the only child allowed to be absent.
        If childNode Is Nothing Then
            'This should default to original, to support backward compatibility
            Status = FileStatusEnum.Original
        Else
            mStatus = [Enum].Parse(GetType(FileStatusEnum), childNode.InnerText)
        End If

        Me.mIsLastAutoSave = False
        Me.mHasModified = False
    End Sub

    ''' <summary>
    ''' Field-by-field copy used by the Catalog copy constructor.
    ''' </summary>
    Friend Sub New(ByVal source As CatalogEntry)
        Me.mCatalogID = source.mCatalogID
        Me.mFileName = source.mFileName
        Me.mFileCategory = source.mFileCategory
        Me.mSize = source.mSize
        Me.mStartIndex = source.mStartIndex
        Me.mStatus = source.mStatus
        Me.mIsLastAutoSave = source.mIsLastAutoSave
        Me.mHasModified = source.mHasModified
    End Sub

#Region "Public Properties"

    Public Property FileName() As String
        Get
            Return Me.mFileName
        End Get
        Set(ByVal value As String)
            Me.mFileName = value
        End Set
    End Property

    Public Property CatalogID() As String
        Get
            Return Me.mCatalogID
        End Get
        Set(ByVal value As String)
            Me.mCatalogID = value
        End Set
    End Property

    Public Property FileCategory() As FileCategoryEnum
        Get
            Return Me.mFileCategory
        End Get
        Set(ByVal value As FileCategoryEnum)
            Me.mFileCategory = value
        End Set
    End Property

    ''' <summary>
    ''' Position value stored for the packet, serialized as start_index.
    ''' </summary>
    Public Property StartIndex() As Int64
        Get
            Return Me.mStartIndex
        End Get
        Set(ByVal value As Int64)
            Me.mStartIndex = value
        End Set
    End Property

    Public Property Size() As Int64
        Get
            Return Me.mSize
        End Get
        Set(ByVal value As Int64)
            Me.mSize = value
        End Set
    End Property

    Public Property Status() As FileStatusEnum
        Get
            Return Me.mStatus
        End Get
        Set(ByVal value As FileStatusEnum)
            Me.mStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Not written by WriteXML, so it does not survive a save and reload.
    ''' </summary>
    Public Property IsLastAutoSave() As Boolean
        Get
            Return mIsLastAutoSave
        End Get
        Set(ByVal value As Boolean)
            mIsLastAutoSave = value
        End Set
    End Property

    ''' <summary>
    ''' Also not serialized. RemoveDeletedEntries uses it to keep NewFile entries that were changed.
    ''' </summary>
    Public Property HasModified() As Boolean
        Get
            Return mHasModified
        End Get
        Set(ByVal value As Boolean)
            mHasModified = value
        End Set
    End Property
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Writes one packet element with the names that the XML constructor reads back.
    ''' </summary>
    Public Sub WriteXML(ByVal XmlWriter As System.Xml.XmlWriter)
        XmlWriter.WriteStartElement("packet")
        XmlWriter.WriteElementString("id", Me.CatalogID)
        ' Only the leaf name is stored: C:\tmp\a.xml is written as a.xml, so a reloaded entry's
        ' FileName has no directory part.
        XmlWriter.WriteElementString("name", System.IO.Path.GetFileName(Me.FileName))

        XmlWriter.WriteStartElement("start_index")
        XmlWriter.WriteValue(Me.StartIndex)
        XmlWriter.WriteEndElement()

        XmlWriter.WriteStartElement("size")
        XmlWriter.WriteValue(Me.Size)
        XmlWriter.WriteEndElement()

        XmlWriter.WriteStartElement("file_category")
        XmlWriter.WriteValue(CInt(Me.FileCategory))
        XmlWriter.WriteEndElement()

        XmlWriter.WriteStartElement("file_status")
        XmlWriter.WriteValue(CInt(Me.Status))
        XmlWriter.WriteEndElement()

        XmlWriter.WriteEndElement()
    End Sub

#End Region

End Class
