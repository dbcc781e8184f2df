''' <summary>
''' Holds descriptive header metadata for a session file and moves it to and from an XML document
''' whose root element is ace_session_file. WriteXML writes every property as a child element of
''' that root and closes the writer in a Finally block. ReadXML loads a stream into a new
''' XmlDocument, requires the root and an ace_version element, and copies any other elements it
''' finds into the matching properties. A field that is absent from the XML keeps the value the
''' instance already had, so TimeCreated stays at construction time unless the XML supplies one.
''' </summary>
Public Class FileSummary
    Public Sub New()
        ' TimeCreated defaults to the local time of construction; LastModified keeps Date's
        ' default until it is set or read from XML.
        mTimeCreated = DateTime.Now
    End Sub

#Region " Public properties matching file header tags "

#Region " FileVersion "

    Private mFileVersion As String
    Public Property FileVersion() As String
        Get
            Return mFileVersion
        End Get
        Set(ByVal value As String)
            mFileVersion = value
        End Set
    End Property

#End Region

#Region " AceVersion "

    Private mAceVersion As String
    Public Property AceVersion() As String
        Get
            Return mAceVersion
        End Get
        Set(ByVal value As String)
            mAceVersion = value
        End Set
    End Property

#End Region

#Region " Subject "

    Private mSubject As String
    Public Property Subject() As String
        Get
            Return mSubject
        End Get
        Set(ByVal value As String)
            mSubject = value
        End Set
    End Property

#End Region

#Region " Author "

    Private mAuthor As String
    Public Property Author() As String
        Get
            Return mAuthor
        End Get
        Set(ByVal value As String)
            mAuthor = value
        End Set
    End Property

#End Region

#Region " Keywords "

    Private mKeywords As String
    Public Property Keywords() As String
        Get
            Return mKeywords
        End Get
        Set(ByVal value As String)
            mKeywords = value
        End Set
    End Property

#End Region

#Region " TimeCreated "

    Private mTimeCreated As Date
    Public Property TimeCreated() As Date
        Get
            Return mTimeCreated
        End Get
        Set(ByVal value As Date)
            mTimeCreated = value
        End Set
    End Property

#End Region

#Region " LastModified "

    Private mLastModified As Date
    Public Property LastModified() As Date
        Get
            Return mLastModified
        End Get
        Set(ByVal value As Date)
            mLastModified = value
        End Set
    End Property

#End Region

#Region " Comments "

    Private mComments As String
    Public Property Comments() As String
        Get
            Return mComments
        End Get
        Set(ByVal value As String)
            mComments = value
        End Set
    End Property

#End Region

#End Region

#Region " XML File Read/Write "

    ''' <summary>
    ''' XmlWriter.Create runs before the Try, so if the file cannot be opened the exception
    ''' propagates and Close is never reached.
    ''' </summary>
    Public Sub WriteXML(ByVal targetFileName As String)
        Dim xXMLr As Xml.XmlWriter

        ' Open the xml file
        xXMLr = Xml.XmlWriter.Create(targetFileName)
        Try

        xXMLr.WriteStartElement("ace_session_file")

        xXMLr.WriteElementString("file_version", FileVersion)
        xXMLr.WriteElementString("ace_version", AceVersion)
        xXMLr.WriteElementString("subject", Subject)
        xXMLr.WriteElementString("author", Author)
        xXMLr.WriteElementString("keywords", Keywords)

        ' The dates go through WriteValue rather than WriteElementString, so they are written in
        ' the XmlWriter's date-time text form; ReadXML parses them back with CDate.
        xXMLr.WriteStartElement("time_created")
        xXMLr.WriteValue(TimeCreated)
        xXMLr.WriteEndElement()

        xXMLr.WriteStartElement("last_modified")
        xXMLr.WriteValue(LastModified)
        xXMLr.WriteEndElement()

        xXMLr.WriteElementString("comments", Comments)

        ' This ends ace_session_file; the Close in Finally flushes and releases the file even when
        ' a write throws.
        xXMLr.WriteEndElement()

        Finally
            xXMLr.Close()
        End Try
    End Sub

    Public Function ReadXML(ByVal stream As IO.Stream) As Boolean
        Dim xXMLDoc As Xml.XmlDocument
        Dim xNode As Xml.XmlNode
        Dim xRoot As Xml.XmlNode
        xXMLDoc = New Xml.XmlDocument
        ' With XmlResolver set to Nothing, Load does not resolve external resources such as DTDs
        ' that the document references.
        xXMLDoc.XmlResolver = Nothing
        xXMLDoc.Load(stream)

        xRoot = xXMLDoc.SelectSingleNode("ace_session_file")

        ' Returning False at this point or at the ace_version check leaves every property
        ' unchanged, because nothing is assigned until ace_version is found; malformed XML makes
        ' Load throw instead.
        If xRoot Is Nothing Then Return False

        xNode = xRoot.SelectSingleNode("ace_version")
        If xNode Is Nothing Then
            Return False
        End If
        AceVersion = xNode.InnerText

        xNode = xRoot.SelectSingleNode("file_version")
        If xNode IsNot Nothing Then FileVersion = xNode.InnerText

        xNode = xRoot.SelectSingleNode("subject")
        If xNode IsNot Nothing Then Subject = xNode.InnerText

        xNode = xRoot.SelectSingleNode("author")
        If xNode IsNot Nothing Then Author = xNode.InnerText

        xNode = xRoot.SelectSingleNode("keywords")
        If xNode IsNot Nothing Then Keywords = xNode.InnerText

        xNode = xRoot.SelectSingleNode("time_created")
        ' CDate parses with the current culture and throws on text it cannot read as a date;
        ' properties assigned earlier in this method stay updated.
        If xNode IsNot Nothing Then TimeCreated = CDate(xNode.InnerText)

        xNode = xRoot.SelectSingleNode("last_modified")
        If xNode IsNot Nothing Then LastModified = CDate(xNode.InnerText)

        xNode = xRoot.SelectSingleNode("comments")
        If xNode IsNot Nothing Then Comments = xNode.InnerText

        ' True means the root and ace_version were present; every other element is optional.
        Return True
    End Function

#End Region

End Class
