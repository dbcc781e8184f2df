' A CER node that owns a list of child CER items and groups, so groups nest into a tree. It reads
' and writes itself as a "cer-group" XML element, and its child elements become nested CerGroup or
' Cer objects. Its Values and PhaseCodes are the case-insensitive union of its children's. Every
' constructor wires an AggregatesTracker to the child list, and IsModified combines that tracker
' with the inherited property tracker.
Option Compare Text

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Util.Xml

Namespace Methodology
<Guid("46F0DC68-074E-48BF-9BAE-7F5BD58F6AC7")>
<ComVisible(True)>
Public Class CerGroup
  Inherits CerBase

  REM * * * * *  MEMBERS  * * * * *
  Private mCers As New CerCollection
  ''' <summary>The children's subject keywords and phase codes, gathered on first read (see Clear).</summary>
  Private mSubjectKeywords As System.Collections.Specialized.StringCollection
  Private mPhaseCodes As System.Collections.Specialized.StringCollection
  ''' <summary>
  ''' Created in each constructor from this node, its OnModified handler and mCers. The field
  ''' initializer has already built mCers by then, so the tracker is never handed Nothing.
  ''' </summary>
  Private mAggregatesTracker As AggregatesTracker

  REM * * * * * CONSTRUCTORS * * * * *
  Public Sub New()
    mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mCers)
  End Sub
  Public Sub New(ByVal library As Library)
    MyBase.New(library)
    mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mCers)
  End Sub
  Public Sub New(ByVal library As Library, ByVal xmlString As String)
    MyBase.New(library)
    mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mCers)
    ' The tracker is built before SetXml, so it is already attached to mCers when parsing adds the
    ' children.
    SetXml(xmlString)
  End Sub
  Public Sub New(ByVal parent As CerBase)
    MyBase.New(parent)
    mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mCers)
  End Sub
  Public Sub New(ByVal parent As CerBase, ByVal xmlString As String)
    MyBase.New(parent)
    mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mCers)
    SetXml(xmlString)
  End Sub
  Public Sub New(ByVal parent As CerBase, ByVal description As String, ByVal definitionKeyword As String)
    MyBase.New(parent, description, definitionKeyword)
    mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mCers)
  End Sub
  Public Sub New(ByVal parent As CerBase, ByVal description As String, ByVal definitionKeyword As String, ByVal cers As ICollection)
    MyBase.New(parent, description, definitionKeyword)
    mAggregatesTracker = New AggregatesTracker(Me, AddressOf OnModified, mCers)
    mCers.AddRange(cers)
  End Sub

  REM * * * * *  PROPERTIES  * * * * *
  Public Overrides ReadOnly Property Values() As System.Collections.Specialized.StringCollection
    Get
      ' Children are merged in order, and a keyword already present in any casing is skipped.
      ' Children holding Cost, Labor and cost, Material give Cost, Labor, Material. A child whose
      ' Values is Nothing adds nothing.
      If (mSubjectKeywords Is Nothing) Then
        mSubjectKeywords = New System.Collections.Specialized.StringCollection
        For Each cer As CerBase In Me.Cers
          If cer.Values IsNot Nothing Then
            For Each subjectKeyword As String In cer.Values
              If Strings.FindCaseInsensitive(mSubjectKeywords, subjectKeyword) < 0 _
              Then mSubjectKeywords.Add(subjectKeyword)
            Next
          End If
        Next
      End If

      Return mSubjectKeywords
    End Get
  End Property

  Public Overrides ReadOnly Property PhaseCodes() As System.Collections.Specialized.StringCollection
    Get
      ' Same merge as Values, over the children's phase codes: the first spelling wins and later
      ' case variants are skipped.
      If (mPhaseCodes Is Nothing) Then
        mPhaseCodes = New System.Collections.Specialized.StringCollection
        For Each cer As CerBase In Me.Cers
          If cer.PhaseCodes IsNot Nothing Then
            For Each phaseCode As String In cer.PhaseCodes
              If Strings.FindCaseInsensitive(mPhaseCodes, phaseCode) < 0 _
              Then mPhaseCodes.Add(phaseCode)
            Next
          End If
        Next
      End If

      Return mPhaseCodes
    End Get
  End Property

  Public ReadOnly Property Cers() As CerCollection
    Get
      Return mCers
    End Get
  End Property

  REM * * * * *  HAS MODIFIED...  * * * * *
  Public Overrides ReadOnly Property IsModified() As Boolean
    Get
      ' Reports a change when either this node's own properties or its child list has been
      ' modified.
      Return (PropertiesTracker.HasModifiedValues _
        OrElse mAggregatesTracker.HasModifiedItems)
    End Get
  End Property

  REM * * * * *  TRACKERS  * * * * *
  Protected Overrides ReadOnly Property AggregatesTracker() As AggregatesTracker
    Get
      Return mAggregatesTracker
    End Get
  End Property

  REM * * * * *  XML METHODS  * * * * *
  Public Overrides Function GetXml() As String
    Dim sw As New StringWriter
    Dim tw As New XmlTextWriter(sw)
    tw.Formatting = Formatting.Indented
    tw.WriteStartElement("cer-group")
    Dim attributes As AttributesCollection = GetAttributes()
    attributes.Write(tw)

    ' WriteRaw inserts each child's XML unescaped and outside the writer's indentation, framed by
    ' newlines, so the cer-group element wraps its children's own elements.
    For Each item As CerBase In Me.Cers
      tw.WriteRaw(vbNewLine & item.GetXml() & vbNewLine)
    Next

    tw.WriteEndElement()
    Return sw.ToString()
  End Function
  Public Overrides Sub SetXml(ByVal xmlString As String)
    ' Clearing first means a repeated SetXml replaces the children instead of appending to them,
    ' and it also drops the cached unions.
    Clear()
    Dim reader As New ElementReader(xmlString)

    Try
      While (reader.Read())
        ' The outermost cer-group, which has no parent, supplies this node's attributes. Cer-group
        ' and cer-item elements under a cer-group become child nodes built from their outer XML,
        ' and each child parses its own contents. Other elements are ignored.
        If (reader.CurrentElement = "cer-group" _
        AndAlso reader.ParentElement = String.Empty) Then
          SetAttributes(reader.GetAttributes())
        ElseIf (reader.CurrentElement = "cer-group" _
        AndAlso reader.ParentElement = "cer-group") Then
          mCers.Add(New CerGroup(Me, reader.ReadOuterXml))
        ElseIf (reader.CurrentElement = "cer-item" _
        AndAlso reader.ParentElement = "cer-group") Then
          mCers.Add(New Cer(Me, reader.ReadOuterXml))
        End If
      End While
    Finally
      ' Runs even when parsing throws, so the reader is disposed on every path.
      If (reader IsNot Nothing) Then reader.Dispose()
    End Try
  End Sub

  REM * * * * *  CLEAR  * * * * *
  Protected Overrides Sub Clear()
    MyBase.Clear()
    ' Nulling the caches makes Values and PhaseCodes rebuild from the new children on their next
    ' read.
    mPhaseCodes = Nothing
    mSubjectKeywords = Nothing
    mCers.Clear()
  End Sub
End Class
End Namespace
