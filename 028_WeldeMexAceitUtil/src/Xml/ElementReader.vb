Imports System.IO
Imports System.Xml

Namespace Xml
    ''' <summary>
    ''' Forward-only walker that stops only on element starts and text nodes, and keeps the names of
    ''' the current and enclosing elements. It tracks them with a stack because XmlReader reports no
    ''' end node for an empty element such as &lt;a/&gt;, and skips past an element after
    ''' ReadOuterXml.
    ''' </summary>
    Public Class ElementReader
        Implements IDisposable

        '--------------------------------------------------------------------------------
        ' constructor
        Public Sub New(ByVal xmlString As String)
            If xmlString IsNot Nothing AndAlso xmlString.Length > 0 Then
                ' The resolver is set to Nothing so DTDs and other external references are not
                ' fetched. A null or empty string leaves no reader, so Read returns False and
                ' NodeType is None.
                Me.mXmlReader = New XmlTextReader(New StringReader(xmlString)) With {.XmlResolver = Nothing}
            End If
        End Sub

        Public Sub New(ByVal xmlReader As XmlReader)
            Me.mXmlReader = xmlReader
        End Sub

        '--------------------------------------------------------------------------------
        ' public methods and membervariables
        Public ReadOnly Property ParentElement() As String
            Get
                Return Me.mParentElement
            End Get
        End Property

        Public ReadOnly Property CurrentElement() As String
            Get
                Return Me.mCurrentElement
            End Get
        End Property

        Public ReadOnly Property NodeType() As XmlNodeType
            Get
                If Me.mXmlReader IsNot Nothing Then
                    Return Me.mXmlReader.NodeType
                End If

                Return XmlNodeType.None
            End Get
        End Property

        Public ReadOnly Property [Namespace]() As String
            Get
                If Me.mXmlReader IsNot Nothing Then
                    Return Me.mXmlReader.NamespaceURI
                End If
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return Me.mText
            End Get
        End Property

        ''' <summary>
        ''' Returns True on an element start or a text node, and False at end of input. Trace for
        ''' &lt;a&gt;&lt;b/&gt;x&lt;/a&gt;: the first call stops on a with parent Nothing, and the
        ''' second stops on b with parent a. The third first pops b because it was empty, making a
        ''' current again, then stops on the text x. The fourth pops a on its end tag and returns
        ''' False when input ends.
        ''' </summary>
        Public Function Read() As Boolean
            If Me.mXmlReader IsNot Nothing Then
                Me.mText = Nothing

                Dim hasReadOuterXml As Boolean = Me.mHasReadOuterXml
                Dim isEmptyElement As Boolean = Me.mIsEmptyElement

                Me.mHasReadOuterXml = False
                Me.mIsEmptyElement = False

                ' After ReadOuterXml or ReadInnerXml the reader already sits past the element. The
                ' first pass therefore skips Read and only pops the consumed element.
                Do While hasReadOuterXml OrElse Me.mXmlReader.Read()
                    If hasReadOuterXml OrElse isEmptyElement Then
                        Me.mCurrentElement = Me.PopElement()
                        Me.mParentElement = Me.PeekElement()
                    End If

                    If Me.mXmlReader.NodeType = XmlNodeType.Element Then
                        ' The stack holds each enclosing element's name, with Nothing as the
                        ' root's parent, so an end tag can restore both current and parent.
                        Me.mParentElement = Me.mCurrentElement
                        Me.mElementStack.Push(Me.mParentElement)

                        Me.mCurrentElement = Me.mXmlReader.Name
                        Me.mIsEmptyElement = Me.mXmlReader.IsEmptyElement

                        Return True
                    End If

                    If Me.mXmlReader.NodeType = XmlNodeType.Text Then
                        Me.mText = Me.mXmlReader.Value

                        Return True
                    End If

                    If Me.mXmlReader.NodeType = XmlNodeType.EndElement Then
                        Me.mCurrentElement = Me.PopElement()
                        Me.mParentElement = Me.PeekElement()
                    End If

                    hasReadOuterXml = False
                    isEmptyElement = False
                Loop
            End If
        End Function

        ''' <summary>
        ''' Consumes the whole current element including its children. The flag makes the next Read
        ''' pop the element instead of waiting for an end tag the reader has already passed. Called
        ''' on anything other than an element start, it throws.
        ''' </summary>
        Public Function ReadOuterXml() As String
            If Me.NodeType = XmlNodeType.Element Then
                ReadOuterXml = Me.mXmlReader.ReadOuterXml()
                Me.mHasReadOuterXml = True
            Else
                Throw New InvalidOperationException()
            End If
        End Function

        Public Function ReadInnerXml() As String
            ' Same bookkeeping as ReadOuterXml, but on a non-element node it returns Nothing
            ' instead of throwing.
            If Me.NodeType = XmlNodeType.Element Then
                ReadInnerXml = Me.mXmlReader.ReadInnerXml()
                Me.mHasReadOuterXml = True
            End If
        End Function

        Public Function GetAttributes() As AttributesCollection
            If Me.NodeType = XmlNodeType.Element Then
                Return New AttributesCollection(Me.mXmlReader)
            End If
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        '--------------------------------------------------------------------------------
        ' protected methods and membervariables
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Closes the reader even when the caller passed it in, so the caller must not use that
            ' reader afterwards.
            If disposing AndAlso Me.mXmlReader IsNot Nothing Then
                Me.mXmlReader.Close()
                Me.mXmlReader = Nothing
            End If
        End Sub

        '--------------------------------------------------------------------------------
        ' private methods and membervariables
        Private mXmlReader As XmlReader
        Private mElementStack As Stack = New Stack()
        Private mCurrentElement As String
        Private mParentElement As String
        Private mIsEmptyElement As Boolean
        Private mHasReadOuterXml As Boolean
        Private mText As String

        Private Function PeekElement() As String
            If Me.mElementStack.Count > 0 Then
                Return Me.mElementStack.Peek()
            End If

            Return Nothing
        End Function

        Private Function PopElement() As String
            If Me.mElementStack.Count > 0 Then
                Return Me.mElementStack.Pop()
            End If

            Return Nothing
        End Function
    End Class
End Namespace
