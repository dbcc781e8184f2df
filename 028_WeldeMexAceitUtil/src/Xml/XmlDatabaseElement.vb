' Wraps one XML element for a shared XmlDatabase, which is either read from its XmlReader or
' written through its XmlWriter, and only the element the database reports as ActiveElement may
' touch the stream directly. When reading, the constructor takes the name and attributes from the
' reader, and children are pulled one at a time by ReadNextChild, which ReadToEnd and the nested
' Enumerator drive. When writing, an unbuffered element writes attributes, text and children to
' the writer at once, so calls must follow document order. A buffered element keeps them in
' mAttributes, mText and mElements until Commit writes the whole subtree in one pass. EnterElement
' and LeaveElement calls on the database are paired around each start and end tag.
Option Compare Text
Imports System.Collections
Imports System.Globalization
Imports System.Xml
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Xml

Namespace Xml
Public Class XmlDatabaseElement
    Implements IEnumerable

    Private mName As String
    Private mDatabase As XmlDatabase
    Private mParentElement As XmlDatabaseElement
    ''' <summary>
    ''' Stays True until the first child is read or written; an unbuffered element can only be
    ''' enumerated while this is still True.
    ''' </summary>
    Private mIsAtStart As Boolean = True
    ''' <summary>
    ''' Set once the end tag has been consumed or written; ReadToEnd does nothing when it is True.
    ''' </summary>
    Private mIsAtEnd As Boolean = False
    Private mIsBuffered As Boolean
    ''' <summary>
    ''' Attribute name to string value; filled from the reader, or holds writes until Commit when
    ''' buffered.
    ''' </summary>
    Private mAttributes As New Hashtable
    ''' <summary>
    ''' Child elements in document order, kept only for buffered elements, both those read and those
    ''' to be committed.
    ''' </summary>
    Private mElements As New ArrayList
    ''' <summary>
    ''' Holds the last text node read, or the text to commit; when set, Commit writes it instead of
    ''' mElements.
    ''' </summary>
    Private mText As String

#Region " Construction "

    Friend Sub New(ByVal database As XmlDatabase, ByVal parent As XmlDatabaseElement, _
        ByVal isBuffered As Boolean)

        If database Is Nothing Then _
            Throw New ArgumentNullException()

        mDatabase = database
        mIsBuffered = isBuffered

        ' An unbuffered element must be created under the element that is active right now,
        ' because it will write to or read from the shared stream at the current position; a
        ' buffered element may be attached to any parent.
        If mIsBuffered OrElse parent Is mDatabase.ActiveElement Then _
            mParentElement = parent _
        Else _
            Throw New ArgumentException("invalid parent")

        If mDatabase.Mode = XmlDatabase.ModeEnum.Read Then
            Dim r As XmlReader = mDatabase.Reader
            mName = r.Name
            ' The new element is entered before its attributes are read, so it becomes the one
            ' allowed to call ReadNextChild.
            mDatabase.EnterElement(Me)
            ' Hashtable.Add throws if a name comes twice; MoveToNextAttribute leaves the reader on
            ' an attribute node.
            While r.MoveToNextAttribute()
                mAttributes.Add(r.Name, r.Value)
            End While
            ' Moves back from the last attribute to the element node so IsEmptyElement reports on
            ' the element itself.
            r.MoveToElement()
            ' A self-closing element such as <a x="1"/> has no end tag to read, so it is left and
            ' marked ended at once; ReadToEnd then returns without reading.
            If r.IsEmptyElement Then
                mDatabase.LeaveElement()
                mIsAtEnd = True
            End If
        ElseIf mDatabase.Mode <> XmlDatabase.ModeEnum.Write Then
            Throw New ArgumentException("Invalid database mode")
        End If
    End Sub

#End Region

#Region " Properties "

    Public ReadOnly Property Name() As String
        Get
            Return mName
        End Get
    End Property

    Public Property IsBuffered() As Boolean
        Get
            Return mIsBuffered
        End Get
        Set(ByVal value As Boolean)
            ' Buffering can be switched on but never off; a False assignment is ignored so data
            ' already held in the buffers is not lost.
            If Not mIsBuffered AndAlso value Then _
                mIsBuffered = True
        End Set
    End Property

    Public ReadOnly Property Attributes() As String()
        Get
            ' With no attributes the getter ends without a Return and yields Nothing, not an empty
            ' array.
            If mAttributes.Keys.Count > 0 Then
                Dim result(mAttributes.Keys.Count - 1) As String
                mAttributes.Keys.CopyTo(result, 0)
                Return result
            End If
        End Get
    End Property

    Public ReadOnly Property Text As String
        Get
            Return mText
        End Get
    End Property

#End Region

#Region " Attributes "

    Public Function GetAttributes() As NameValueCollection
        ' Return the attribute names and values in a NameValueCollection 
        ' Allows flexibility in how the GetAttribute() methods are used
        Dim result As New NameValueCollection
        Dim s As String
        For Each s In mAttributes.Keys
            result.Add(s, DirectCast(mAttributes(s), String))
        Next 's
        Return result
    End Function

    Public Function GetAttribute(ByVal name As String) As String
        If name Is Nothing OrElse name.Trim.Length = 0 Then _
            Throw New ArgumentException("Name not specified")
        ' The Hashtable indexer gives Nothing for a missing name, so every overload below falls
        ' back to its default when the attribute is absent; a present but malformed value makes
        ' Parse throw.
        Return CStr(mAttributes(name))
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As String) As String

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then _
            Return result _
        Else _
            Return defaultValue
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As Int16, _
        Optional ByVal minValue As Int16 = Int16.MinValue, _
        Optional ByVal maxValue As Int16 = Int16.MaxValue) As Int16

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then
            ' Values out of range are clamped, not rejected: with "250", minValue 0 and maxValue
            ' 100 the result is 100; with "-5" it is 0.
            Dim n As Short = Int16.Parse(result)
            If n < minValue Then
                n = minValue
            ElseIf n > maxValue Then
                n = maxValue
            End If
            Return n
        Else
            Return defaultValue
        End If
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As Int64, _
        Optional ByVal minValue As Int64 = Int64.MinValue, _
        Optional ByVal maxValue As Int64 = Int64.MaxValue) As Int64

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then
            Dim n As Long = Int64.Parse(result)
            If n < minValue Then
                n = minValue
            ElseIf n > maxValue Then
                n = maxValue
            End If
            Return n
        Else
            Return defaultValue
        End If
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As Int32, _
        Optional ByVal minValue As Int32 = Int32.MinValue, _
        Optional ByVal maxValue As Int32 = Int32.MaxValue) As Int32

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then
            Dim n As Integer = Int32.Parse(result)
            If n < minValue Then
                n = minValue
            ElseIf n > maxValue Then
                n = maxValue
            End If
            Return n
        Else
            Return defaultValue
        End If
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As Double, _
        Optional ByVal minValue As Double = Double.MinValue, _
        Optional ByVal maxValue As Double = Double.MaxValue) As Double

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then
            Dim n As Double = Double.Parse(result)
            If n < minValue Then
                n = minValue
            ElseIf n > maxValue Then
                n = maxValue
            End If
            Return n
        Else
            Return defaultValue
        End If
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As Single, _
        Optional ByVal minValue As Single = Single.MinValue, _
        Optional ByVal maxValue As Single = Single.MaxValue) As Single

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then
            Dim n As Single = Single.Parse(result)
            If n < minValue Then
                n = minValue
            ElseIf n > maxValue Then
                n = maxValue
            End If
            Return n
        Else
            Return defaultValue
        End If
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As Decimal, _
        Optional ByVal minValue As Decimal = Decimal.MinValue, _
        Optional ByVal maxValue As Decimal = Decimal.MaxValue) As Decimal

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then
            Dim n As Decimal = Decimal.Parse(result)
            If n < minValue Then
                n = minValue
            ElseIf n > maxValue Then
                n = maxValue
            End If
            Return n
        Else
            Return defaultValue
        End If
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As Boolean) As Boolean

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then _
            Return Boolean.Parse(result) _
        Else _
            Return defaultValue
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As DateTime) As DateTime

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then _
            Return DateTime.Parse(result) _
        Else _
            Return defaultValue
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As DateTime, _
        ByVal culture As CultureInfo) As DateTime

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then _
            Return DateTime.Parse(result, culture) _
        Else _
            Return defaultValue
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As TriState, _
        ByVal allowDefault As Boolean) As TriState

        Dim result As String = GetAttribute(name)
        If result IsNot Nothing Then
            Dim value As TriState = Convert.ToTriState(result)
            ' A parsed Default is replaced by defaultValue unless allowDefault is True; a missing
            ' attribute always yields defaultValue.
            If allowDefault OrElse value <> TriState.Default Then _
                Return value _
            Else _
                Return defaultValue
        Else
            Return defaultValue
        End If
    End Function

    Public Function GetAttribute(ByVal name As String, _
        ByVal defaultValue As Object, _
        ByVal enumType As Type) As Object

        If enumType Is Nothing Then _
            Throw New ArgumentNullException("enumType")
        If Not enumType.IsEnum Then
            Throw New ArgumentException("Type must be enumeration")
        End If

        Dim result As String = GetAttribute(name)
        If result Is Nothing Then
            ' Enums marked with the Flags attribute go through ParseFlags; others use
            ' case-insensitive System.Enum.Parse, so "red" matches a member named Red.
            Return defaultValue
        ElseIf Not [Enum].HasFlagsAttribute(enumType) Then
            Return System.Enum.Parse(enumType, result, True)
        Else
            Return [Enum].ParseFlags(enumType, result)
        End If
    End Function

#End Region

#Region " Read "

    Public Sub ReadToEnd()
        ' Recursing into each child before reading the next leaves the reader just past this
        ' element's end tag, which lets the parent resume at its next child.
        If Not mIsAtEnd Then
            ValidateActive(XmlDatabase.ModeEnum.Read)
            Try
                Dim child As XmlDatabaseElement = ReadNextChild()
                While child IsNot Nothing
                    child.ReadToEnd()
                    child = ReadNextChild()
                End While
            Catch e As XmlException
                Throw New RethrownException(e)
            End Try
            ' while
        End If
        ' not end element
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        ' In write mode the function ends without a Return and gives Nothing, so For Each over a
        ' writing element fails.
        If mDatabase.Mode = XmlDatabase.ModeEnum.Read Then _
            Return New Enumerator(Me)
        ' read mode
    End Function

    Private Function ReadNextChild() As XmlDatabaseElement
        ValidateMode(XmlDatabase.ModeEnum.Read)

        ' Only the active element may advance the reader; any other element falls through and gets
        ' Nothing.
        If mDatabase.ActiveElement Is Me Then
            mIsAtStart = False

            Try
                Dim r As XmlReader = mDatabase.Reader
                ' Node types other than element, text and end tag, such as comments, are skipped
                ' by the loop.
                While r.Read()
                    If r.NodeType = XmlNodeType.Element Then
                        ' The child's constructor enters it, so it becomes the active element; its
                        ' own content must be read, for example by ReadToEnd, before this element
                        ' can read again.
                        Dim child As New XmlDatabaseElement(mDatabase, Me, mIsBuffered)
                        If mIsBuffered Then _
                            mElements.Add(child)
                        Return child
                    ElseIf r.NodeType = XmlNodeType.Text Then
                        ' Each text node overwrites the last, so with mixed content only the final
                        ' text run is kept.
                        mText = mDatabase.Reader.Value
                    ElseIf r.NodeType = XmlNodeType.EndElement Then
                        ' Reaching this element's end tag hands control back and ends reading;
                        ' running out of input also returns Nothing.
                        mDatabase.LeaveElement()
                        mIsAtEnd = True ' aceit12054
                        Return Nothing
                    End If
                    ' if/else if/else if
                End While
                ' while
            Catch e As XmlException
                Throw New RethrownException(e)
            End Try
            ' try
        End If
        ' element

    End Function

#End Region

#Region " Write "

    Public Sub WriteAttributes(ByVal attributes As NameValueCollection)
        ' Used to write name/value pairs from a NameValueCollection
        ' Allows flexibility in how the WriteAttribute() methods are used
        Dim s As String
        For Each s In attributes.Keys
            WriteAttribute(s, attributes(s))
        Next 's
    End Sub

    Public Sub WriteAttribute(ByVal name As String, ByVal value As String)
        If name Is Nothing OrElse name.Trim.Length = 0 Then _
            Throw New ArgumentException("Name not specified")
        ' Null values are refused here, so a NameValueCollection passed to WriteAttributes must
        ' not hold Nothing values.
        If value Is Nothing Then _
            Throw New ArgumentNullException("value") '12028

        ' When buffered, a repeated name overwrites the earlier value; unbuffered writes go
        ' straight to the writer and need this element to be active.
        If mIsBuffered Then
            mAttributes(name) = value
        Else

            ValidateActive(XmlDatabase.ModeEnum.Write)
            Try
                mDatabase.Writer.WriteAttributeString(name, value)
            Catch e As XmlException
                Throw New RethrownException(e)
            End Try
            ' try
        End If
        ' buffered/not buffered

    End Sub

    Public Sub WriteText(ByVal text As String)
        ' Nothing is written as empty text; when buffered, a later call replaces an earlier one
        ' rather than appending.
        If text Is Nothing Then
            text = String.Empty
        End If

        If mIsBuffered Then
            mText = text
        Else

            ValidateActive(XmlDatabase.ModeEnum.Write)
            Try
                mDatabase.Writer.WriteString(text)
            Catch e As XmlException
                Throw New RethrownException(e)
            End Try
        End If
    End Sub

    Public Sub WriteChild(ByVal name As String, ByVal dbNode As IDbNode, _
        ByVal o As Object)

        WriteChild(name, dbNode, o, New String() {}, New String() {})
    End Sub

    Public Sub WriteChild(ByVal name As String, ByVal dbNode As IDbNode, _
        ByVal o As Object, ByVal attributeName As String, _
        ByVal attributeValue As String)

        WriteChild(name, dbNode, o, New String() {attributeName}, _
            New String() {attributeValue})
    End Sub

    Public Sub WriteChild(ByVal name As String, ByVal dbNode As IDbNode, _
        ByVal o As Object, ByVal attributeNames() As String, _
        ByVal attributeValues() As String)

        If name Is Nothing OrElse name.Trim.Length = 0 Then _
            Throw New ArgumentException("Name not specified")

        ' Two empty arrays both have upper bound -1 and pass, which is how the first overload
        ' writes a child without attributes.
        If attributeNames.GetUpperBound(0) <> _
            attributeValues.GetUpperBound(0) Then

            Throw New ArgumentException("Array bounds do not match")
        End If

        If Not mIsBuffered Then _
            ValidateActive(XmlDatabase.ModeEnum.Write) _
        Else _
            ValidateMode(XmlDatabase.ModeEnum.Write)

        ' In unbuffered mode the child's constructor requires Me to be the active element, which
        ' ValidateActive above has just checked.
        Dim child As New XmlDatabaseElement(mDatabase, Me, mIsBuffered)
        child.mName = name
        If Not mIsBuffered Then
            ' The child is entered before its start tag, so its WriteAttribute calls below pass
            ' their ValidateActive check.
            mDatabase.EnterElement(child)
            mDatabase.Writer.WriteStartElement(name)
            mIsAtStart = False
        Else
            mElements.Add(child)
        End If
        Dim name_i As Integer
        For name_i = 0 To attributeNames.GetUpperBound(0)
            child.WriteAttribute(attributeNames(name_i), attributeValues(name_i))
        Next 'name_i

        ' The IDbNode writes the object's content into the child; it may set child.IsBuffered to
        ' True to collect data before anything is written.
        If dbNode IsNot Nothing Then _
            dbNode.SaveData(child, o)

        If Not mIsBuffered Then

            ' A child that became buffered in SaveData is still active, so Commit skips the start
            ' tag, writes the stored attributes, text or children, and then closes it.
            If child.mIsBuffered Then
                ' child contains buffered data; commit
                child.Commit()
            Else
                ' child element is closed
                Try
                    mDatabase.Writer.WriteEndElement()
                Catch e As XmlException
                    Throw New RethrownException(e)
                Finally
                    mDatabase.LeaveElement()
                    mIsAtEnd = True ' aceit12054
                End Try
                ' try
            End If
            ' child.IsBuffered
        End If
        ' not buffered

    End Sub

    ''' <summary>
    ''' The returned element has no name and is not entered; Open must name and open it before it
    ''' can take content.
    ''' </summary>
    Public Function AddChild() As XmlDatabaseElement
        If Not mIsBuffered Then _
            ValidateActive(XmlDatabase.ModeEnum.Write) _
        Else _
            ValidateMode(XmlDatabase.ModeEnum.Write)

        Return New XmlDatabaseElement(mDatabase, Me, mIsBuffered)
    End Function

    Public Function BeginChild(ByVal name As String) As XmlDatabaseElement
        If name Is Nothing OrElse name.Trim.Length = 0 Then _
            Throw New ArgumentException()

        If Not mIsBuffered Then _
            ValidateActive(XmlDatabase.ModeEnum.Write) _
        Else _
            ValidateMode(XmlDatabase.ModeEnum.Write)

        ' Unlike WriteChild, the child is left open and active; the caller must close it with
        ' Close before writing more under this element.
        Dim child As New XmlDatabaseElement(mDatabase, Me, mIsBuffered)
        child.mName = name
        If Not mIsBuffered Then
            mDatabase.EnterElement(child)
            Try
                mDatabase.Writer.WriteStartElement(name)
            Catch e As XmlException
                Throw New RethrownException(e)
            Catch
                ' Any non-XML failure while starting the tag undoes EnterElement so the database
                ' does not point at a child that was never written.
                mDatabase.LeaveElement()
                Throw
            Finally
                mIsAtStart = False
            End Try
            ' try
        Else
            mElements.Add(child)
        End If

        Return child
    End Function

    Public Sub Open(ByVal name As String)
        If name Is Nothing OrElse name.Trim.Length = 0 Then _
            Throw New ArgumentException()
        mName = name
        ' The name is stored before this check, so it is changed even when Open then throws
        ' because the element is already open.
        ValidateNotOpen(XmlDatabase.ModeEnum.Write)
        If Not mIsBuffered AndAlso _
            mDatabase.ActiveElement IsNot mParentElement Then

            Throw New InvalidOperationException()
        End If

        ' Under a buffered parent the element is only registered, and the parent's Commit writes
        ' it later; otherwise its start tag is written now.
        If mParentElement IsNot Nothing AndAlso _
            mParentElement.mIsBuffered Then

            mParentElement.mElements.Add(Me)
        Else
            mDatabase.EnterElement(Me)
            Try
                mDatabase.Writer.WriteStartElement(mName)
            Catch e As XmlException
                Throw New RethrownException(e)
            Catch
                mDatabase.LeaveElement()
                Throw
            End Try
        End If
    End Sub

    Public Sub Close()
        ' A child of a buffered parent is written by the parent's Commit, so closing it here
        ' writes nothing.
        If mParentElement IsNot Nothing AndAlso _
            mParentElement.mIsBuffered Then

            Exit Sub
        End If

        ' A buffered element writes its whole stored content at close, start tag included if it
        ' was never entered.
        If mIsBuffered Then
            Commit()
        Else
            ValidateActive(XmlDatabase.ModeEnum.Write)
            Try
                mDatabase.Writer.WriteEndElement()
            Catch e As XmlException
                Throw New RethrownException(e)
            Catch
            Finally
                mDatabase.LeaveElement()
                mIsAtEnd = True ' aceit12054
            End Try
        End If
    End Sub

    Friend Sub Commit()
        ' An element not yet entered opens itself here; one that is already active, as after
        ' WriteChild or BeginChild, only needs its closing part written.
        If mDatabase.ActiveElement IsNot Me Then
            ValidateNotOpen(XmlDatabase.ModeEnum.Write)
            mDatabase.EnterElement(Me)
            Try
                mDatabase.Writer.WriteStartElement(mName)
            Catch e As XmlException
                Throw New RethrownException(e)
            Catch
                mDatabase.LeaveElement()
                Throw
            End Try
        Else
            ValidateMode(XmlDatabase.ModeEnum.Write)
        End If

        Dim name As String
        Dim value As String
        ' Attributes must be written before any text or child, since the writer puts them on the
        ' open start tag.
        For Each name In mAttributes.Keys
            value = CStr(mAttributes(name))
            Try
                mDatabase.Writer.WriteAttributeString(name, value)
            Catch e As XmlException
                Throw New RethrownException(e)
            End Try
        Next 'name

        ' Text and children are exclusive here: an element with mText set writes only that text
        ' and its stored children are dropped.
        If mText IsNot Nothing Then
            Try
                mDatabase.Writer.WriteString(mText)
            Catch e As XmlException
                Throw New RethrownException(e)
            End Try
        Else
            Dim child As XmlDatabaseElement
            For Each child In mElements
                ' Each child's Commit enters, writes and leaves itself in turn, so the subtree
                ' comes out depth first in the order the children were added.
                child.Commit()
            Next 'child
        End If

        Try
            mDatabase.Writer.WriteEndElement()
        Catch e As XmlException
            Throw New RethrownException(e)
        Catch
        Finally
            mDatabase.LeaveElement()
            mIsAtEnd = True ' aceit12054
        End Try

    End Sub

#End Region

#Region " Validation "

    ''' <summary>
    ''' Checks only the database mode, for buffered operations that never touch the stream position.
    ''' </summary>
    Private Sub ValidateMode(ByVal [mode] As XmlDatabase.ModeEnum)
        If mDatabase.Mode <> [mode] Then _
            Throw New NotSupportedException()
    End Sub

    ''' <summary>
    ''' Direct stream writes need both the right mode and this element being the active one.
    ''' </summary>
    Private Sub ValidateActive(ByVal [mode] As XmlDatabase.ModeEnum)
        If mDatabase.Mode <> [mode] Then _
            Throw New NotSupportedException()
        If mDatabase.ActiveElement IsNot Me Then _
            Throw New InvalidOperationException()
    End Sub

    ''' <summary>
    ''' Guards Open and Commit against writing a second start tag for an element the database
    ''' already counts as open.
    ''' </summary>
    Private Sub ValidateNotOpen(ByVal [mode] As XmlDatabase.ModeEnum)
        If mDatabase.Mode <> [mode] Then _
            Throw New NotSupportedException()
        If mDatabase.IsInElement(Me) Then _
            Throw New InvalidOperationException()
    End Sub

#End Region

#Region " Enumerator "

    Private Class Enumerator
        Implements IEnumerator

        Private mParentElement As XmlDatabaseElement
        Private mCurrentElement As XmlDatabaseElement
        ''' <summary>
        ''' Index into mElements for buffered parents; -1 means before the first item.
        ''' </summary>
        Private mElementIndex As Integer = -1

        Friend Sub New(ByVal element As XmlDatabaseElement)
            mParentElement = element
            ' An unbuffered element reads children straight from the stream, so it can be
            ' enumerated only once, before any child has been read.
            If Not (mParentElement.mIsAtStart Or mParentElement.mIsBuffered) Then _
                Throw New InvalidOperationException()
        End Sub

        Public ReadOnly Property Current() As Object Implements IEnumerator.Current
            Get
                If mCurrentElement Is Nothing Then _
                    Throw New InvalidOperationException()
                Return mCurrentElement
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            ' Gets the next child.

            If mParentElement.mIsBuffered Then _
                mElementIndex += 1
            ' For a buffered parent stored children come first; when the index equals the count,
            ' the next child is read from the stream and ReadNextChild appends it, so the count
            ' grows. With two stored children, indexes 0 and 1 are served from the list, index 2
            ' reads a third child and makes the count 3, index 3 tries to read again, and after
            ' the stream ends a further call finds the index past the count and stops.
            If mParentElement.mIsBuffered AndAlso _
                mElementIndex < mParentElement.mElements.Count Then

                mCurrentElement = CType(mParentElement.mElements(mElementIndex), XmlDatabaseElement)
            ElseIf mParentElement.mIsBuffered AndAlso mElementIndex = _
                mParentElement.mElements.Count Then

                mCurrentElement = mParentElement.ReadNextChild
            ElseIf mParentElement.mIsBuffered Then
                mCurrentElement = Nothing
            Else

                mCurrentElement = mParentElement.ReadNextChild
            End If
            ' element index/ count

            Return Not (mCurrentElement Is Nothing)
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            mCurrentElement = Nothing
            ' A buffered parent can restart from its stored list; an unbuffered one has consumed
            ' its children from the stream and cannot be reset.
            If mParentElement.mIsBuffered Then _
                mElementIndex = -1 _
            Else _
                Throw New InvalidOperationException("Cannot reset element enumerator")
        End Sub

    End Class

#End Region

End Class
End Namespace
