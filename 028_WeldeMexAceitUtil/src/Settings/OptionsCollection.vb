Option Compare Text

Imports System.IO
Imports System.Collections.Generic

Imports WeldeMex.Aceit.Util.Environment
Imports WeldeMex.Aceit.Util.Exceptions
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Collections

Namespace Settings

''' <summary>
''' Contains a collection of options classes.
''' </summary>
Public Class OptionsCollection
    Inherits IndexedCollection(Of OptionsBase)
    Implements IDbNode

#Region " Private Constants "

    Private Const VERSION_ATTRIBUTE As String = "Version"
    Private Const ROOT_TAG As String = "Options"

#End Region

#Region " Constructors "

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ByVal filePath As String)
        MyBase.New()
        mFilePath = filePath
    End Sub

#End Region

#Region " Private Members "

    Private mFileVersion As String
    ''' <summary>
    ''' Holds the DummyOptions built for file entries that match no registered options. It lives
    ''' across loads and SaveData writes it back, so unknown entries survive a load and save round
    ''' trip.
    ''' </summary>
    Private mDummyList As New List(Of OptionsBase)
    Private mCurrentVersion As String = Nothing
    Private mElementName As String = Nothing
    Private mFileName As String = "user.xml"
    Private mFilePath As String = Nothing

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Gets/sets the current collection version (as written by compiler).
    ''' </summary>
    Public Property CurrentVersion() As String
        Get
            Return mCurrentVersion
        End Get
        Set(ByVal value As String)
            mCurrentVersion = value
        End Set
    End Property


    ''' <summary>
    ''' Gets the file version (as read from file)
    ''' </summary>
    Public ReadOnly Property FileVersion() As String
        Get
            ' In Visual Basic a Nothing string equals String.Empty, so until Load reads a
            ' non-empty Version attribute this falls back to CurrentVersion.
            If (mFileVersion <> String.Empty) Then
                Return mFileVersion
            Else
                Return mCurrentVersion
            End If
        End Get
    End Property


    Public Property ElementName() As String
        Get
            Return mElementName
        End Get
        Set(ByVal value As String)
            mElementName = value
        End Set
    End Property


    ''' <summary>
    ''' Gets/sets the filename to load/save options.
    ''' </summary>
    Public Property FileName() As String
        Get
            Return mFileName
        End Get
        Set(ByVal value As String)
            mFileName = value
        End Set
    End Property


    ''' <summary>
    ''' Gets/sets the path to load/save options.
    ''' </summary>
    Public Property FilePath() As String
        Get
            Return mFilePath
        End Get
        Set(ByVal value As String)
            mFilePath = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Adds an options instance to the collection.
    ''' </summary>
    Public Overrides Function Add(ByVal options As OptionsBase) As Integer
        ' A Nothing argument fails here on Key, before the base Add runs.
        Application.Log.Append("Add options '{0}'", options.Key)
        Return MyBase.Add(options)
    End Function

#Region " Persistence Operations "

    ''' <summary>
    ''' Loads information from file.
    ''' </summary>
    Public Sub Load()

        Dim stream As Stream = Nothing

        Try
            Dim filename As String = Files.JoinNameAndPath( _
                AutoSelect(mFilePath, Application.SettingsPath), mFileName)
            Application.Log.Append("Load options file '{0}'", filename)
            Application.Log.Indent()

            Dim fileInfo As New FileInfo(filename)
            stream = fileInfo.Open(FileMode.Open, FileAccess.Read)
            Dim db As New XmlDatabase(stream, XmlDatabase.ModeEnum.Read, False)

            ' Only the first child named ElementName is loaded; later children with the same name
            ' are skipped.
            Dim loadedOnce As Boolean = False

            ' When the root tag differs, nothing is loaded and the file version keeps its previous
            ' value.
            If (db.RootElement.Name = ROOT_TAG) Then
                mFileVersion = db.RootElement.GetAttribute(VERSION_ATTRIBUTE)
                For Each element As XmlDatabaseElement In db.RootElement
                    If (Not loadedOnce) AndAlso _
                        (element.Name = mElementName) Then
                        loadedOnce = True
                        Me.LoadData(element)
                    End If
                Next
            End If

        Catch ex As System.Xml.XmlException
            Exception.Display(ex)

        Catch

        Finally
            Application.Log.Unindent()
            Application.Log.Append("End options file")
            If (stream IsNot Nothing) Then
                stream.Close()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Saves information to file.
    ''' </summary>
    Public Sub Save()

        Dim path As String = AutoSelect(mFilePath, Application.SettingsPath)
        ' Creates the folder if needed, and does nothing if it already exists, so the FileStream
        ' below can be created.
        Directory.CreateDirectory(path)
        Dim stream As Stream = Nothing

        Try
            Dim filename As String = Files.JoinNameAndPath(path, mFileName)
            Application.Log.Append("Save options file '{0}'", filename)
            Application.Log.Indent()

            ' FileMode.Create truncates an existing file or creates a new one.
            stream = New FileStream(filename, FileMode.Create)
            Dim db As XmlDatabase = New XmlDatabase(stream, XmlDatabase.ModeEnum.Write, False)

            Try
                db.RootElement.Open(ROOT_TAG)
                db.RootElement.WriteAttribute(VERSION_ATTRIBUTE, Me.FileVersion)
                ' Me is passed both as the node to write and as the extra object argument.
                db.RootElement.WriteChild(mElementName, Me, Me)

            Catch ex As System.Xml.XmlException
                Exception.Display(ex)

            Finally
                If (db IsNot Nothing) Then
                    db.Close()
                End If
            End Try

        Finally
            Application.Log.Unindent()
            Application.Log.Append("End options file")
            If (stream IsNot Nothing) Then
                stream.Close()
            End If
        End Try

    End Sub


    Friend Sub LoadData(ByVal source As XmlDatabaseElement) Implements IDbNode.LoadData
        If (source Is Nothing) Then
            Throw New ArgumentNullException("source")
        End If

        ' The element is buffered and read to its end before the nested loops walk its section and
        ' options children.
        source.IsBuffered = True
        source.ReadToEnd()

        ' These are working copies, and each match is removed from them so it is used only once.
        ' If the file holds the same registered pair twice, the second copy is not found here. It
        ' then becomes a new FormOptions in the Forms section, or a DummyOptions elsewhere.
        Dim optionsList As New List(Of OptionsBase)(Me)
        Dim dummyList As New List(Of OptionsBase)(mDummyList)

        Try
            For Each sectionElement As XmlDatabaseElement In source
                For Each optionsElement As XmlDatabaseElement In sectionElement
                    Dim options As OptionsBase = _
                        OptionsBase.FindOptions(Of OptionsBase)(optionsList, sectionElement.Name, optionsElement.Name)

                    If (options IsNot Nothing) Then
                        optionsList.Remove(options)
                        Application.Log.Append("Read options '{0}'", options.Key)

                    Else
                        ' Unknown entries in the Forms section become real FormOptions added to
                        ' the collection; unknown entries in other sections become dummies.
                        If (sectionElement.Name = "Forms") Then
                            options = New FormOptions(optionsElement.Name)
                            Me.Add(options)

                        Else
                            options = OptionsBase.FindOptions(Of OptionsBase)(dummyList, sectionElement.Name, optionsElement.Name)
                            If (options IsNot Nothing) Then
                                dummyList.Remove(options)

                            Else
                                options = New DummyOptions(sectionElement.Name, optionsElement.Name)
                                ' The new dummy goes into the field list, not the working copy, so
                                ' SaveData writes it later and the next load reuses it.
                                mDummyList.Add(options)
                                Application.Log.Append("Dummy options '{0}'", options.Key)
                            End If
                        End If
                    End If

                    options.LoadData(optionsElement)

                Next
            Next

        Catch ex As System.Xml.XmlException
            ' XML errors are wrapped and rethrown to the caller. Any other exception ends the
            ' loops silently and keeps the options read so far.
            Throw New RethrownException(ex)

        Catch

        End Try

    End Sub


    Friend Sub SaveData(ByVal destination As XmlDatabaseElement, ByVal o As Object) Implements IDbNode.SaveData
        If (destination Is Nothing) Then
            Throw New ArgumentNullException("destination")
        End If

        ' Registered options come first, then dummies, and this order fixes the order of the
        ' sections.
        Dim optionsList As New List(Of OptionsBase)(Me)
        optionsList.AddRange(mDummyList)

        ' Each pass takes the category of the first remaining options plus every later options
        ' with the same category, removes them, and writes one section. For categories A, B, A and
        ' empty, the passes write A with the first and third options, then B, then General.
        While (optionsList.Count > 0)
            Dim pickedList As New ArrayList
            Dim pickedCategory As String = Nothing
            For Each options As OptionsBase In optionsList
                Dim category As String = options.Category
                ' A Nothing or empty category is grouped under General.
                If (category Is Nothing) OrElse (category.Length = 0) Then
                    category = "General"
                End If
                ' The comparison ignores case, so options in "general" and "General" share the
                ' first spelling met.
                If (pickedList.Count = 0) OrElse (pickedCategory = category) Then
                    pickedCategory = category
                    pickedList.Add(options)
                End If
            Next

            For Each options As OptionsBase In pickedList
                optionsList.Remove(options)
            Next

            Dim sectionElement As XmlDatabaseElement
            sectionElement = destination.AddChild()
            sectionElement.Open(pickedCategory)

            For Each options As OptionsBase In pickedList
                Try
                    Application.Log.Append("Write options '{0}'", options.Key)
                    sectionElement.WriteChild(options.Group, options, o)

                Catch

                End Try
            Next

            sectionElement.Close()
        End While

    End Sub

#End Region

End Class

End Namespace
