Imports System.IO
Imports System.Text
Imports System.Xml

Namespace Xml
    Public Class XmlDatabase
        ''' <summary>
        ''' The constructor accepts only exactly Read or exactly Write; the combined value 3 throws
        ''' ArgumentException.
        ''' </summary>
        Public Enum ModeEnum
            Read = &H1
            Write = &H2
        End Enum

        '--------------------------------------------------------------------------------
        ' constructor
        Public Sub New(ByVal stream As Stream, ByVal mode As ModeEnum, ByVal isBuffered As Boolean)
            If stream Is Nothing Then
                Throw New ArgumentNullException()
            ElseIf mode = ModeEnum.Read Then
                Me.mMode = mode

                Dim xmlReaderSettings As XmlReaderSettings = New XmlReaderSettings()
                ' Turning CheckCharacters off lets the reader accept characters outside the XML
                ' character range. IgnoreWhitespace drops whitespace-only nodes, and the
                ' StreamReader picks the encoding from a byte order mark.
                xmlReaderSettings.CheckCharacters = False
                xmlReaderSettings.IgnoreWhitespace = True

                Me.mReader = XmlReader.Create(New StreamReader(stream, True), xmlReaderSettings)
                ' Skips the declaration, comments and similar nodes so the reader rests on the
                ' root element before the root XmlDatabaseElement is made.
                Me.mReader.MoveToContent()

                Me.mRootElement = New XmlDatabaseElement(Me, Nothing, isBuffered)
            ElseIf mode = ModeEnum.Write Then
                Me.mMode = mode

                ' Writes UTF-8 with indentation directly to the given stream.
                Me.mWriter = New XmlTextWriter(stream, Encoding.UTF8)
                Me.mWriter.Formatting = Formatting.Indented

                Me.mRootElement = New XmlDatabaseElement(Me, Nothing, isBuffered)
            Else
                Throw New ArgumentException()
            End If
        End Sub

        '--------------------------------------------------------------------------------
        ' public methods and membervariables
        Public ReadOnly Property RootElement() As XmlDatabaseElement
            Get
                Return Me.mRootElement
            End Get
        End Property

        Public ReadOnly Property ActiveElement() As XmlDatabaseElement
            Get
                Return Me.mActiveElement
            End Get
        End Property

        Public ReadOnly Property Mode() As ModeEnum
            Get
                Return Me.mMode
            End Get
        End Property

        Public Sub Close()
            If Me.mMode = ModeEnum.Write Then
                ' Each element's Close must end by changing ActiveElement through LeaveElement, or
                ' this loop never ends. It stops when the Nothing pushed by the first EnterElement
                ' is restored.
                Do While Me.mActiveElement IsNot Nothing
                    Me.mActiveElement.Close()
                Loop

                Me.mWriter.Close()
            ElseIf Me.mMode = ModeEnum.Read Then
                Me.mReader.Close()
            End If
        End Sub

        '--------------------------------------------------------------------------------
        ' internal methods and membervariables
        Friend ReadOnly Property Reader() As XmlReader
            Get
                Return Me.mReader
            End Get
        End Property

        Friend ReadOnly Property Writer() As XmlWriter
            Get
                Return Me.mWriter
            End Get
        End Property

        Friend Sub EnterElement(ByVal element As XmlDatabaseElement)
            ' The previously active element, or Nothing for the first entry, is pushed so
            ' LeaveElement can restore it. Calls must pair, because Stack.Pop throws
            ' InvalidOperationException when LeaveElement is called more often than EnterElement.
            Me.mElementStack.Push(Me.mActiveElement)
            Me.mActiveElement = element
        End Sub

        Friend Sub LeaveElement()
            Me.mActiveElement = Me.mElementStack.Pop()
        End Sub

        Friend Function IsInElement(ByVal element As XmlDatabaseElement) As Boolean
            ' True when the element is the active one or any element entered before it and not yet
            ' left.
            If Me.mActiveElement IsNot element AndAlso Not Me.mElementStack.Contains(element) Then
                Return False
            Else
                Return True
            End If
        End Function

        '--------------------------------------------------------------------------------
        ' private methods and membervariables
        Private mMode As ModeEnum
        Private mReader As XmlReader = Nothing
        Private mWriter As XmlTextWriter = Nothing
        Private mRootElement As XmlDatabaseElement = Nothing
        Private mActiveElement As XmlDatabaseElement = Nothing
        Private mElementStack As Stack = New Stack()
    End Class
End Namespace
