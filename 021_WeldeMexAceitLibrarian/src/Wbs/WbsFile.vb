' Holds the contents of a WBS library's signed XML file as four collections: expansions,
' variables, phases and subjects. SetXml parses a document into these collections, and
' GetUnsignedXml writes them back out without a signature, which the base class attaches. Each
' collection property calls LoadSource first, so the collections are filled from the source when a
' caller first reads them. Copy replaces this file's contents with another file's XML. IsModified
' combines a forced flag with the aggregates tracker.
Option Compare Text

Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Workspace
Imports System.Xml

  Namespace Wbs
  ''' <summary>
  ''' Class that represents and manages the data contained in library.wbs.
  ''' </summary>
  Partial Public Class WbsFile
    Inherits SignedXmlDataObjectBase

#Region " Members "

    Private mLibrary As Library
    Private mExpansions As ExpansionCollection
    Private mVariables As VariableCollection
    Private mPhases As PhaseCollection
    Private mSubjects As SubjectCollection
    Private mAggregatesTracker As Util.Events.AggregatesTracker
    ''' <summary>
    ''' Set only by Copy and never cleared in this class, so once it is True, IsModified reports
    ''' True whatever the tracker says.
    ''' </summary>
    Private mForceModified As Boolean

#End Region ' Members

#Region " Constructors "

    Public Sub New(wbsFile As WbsFile)
      Me.New(wbsFile, Nothing)
    End Sub ' New

#End Region ' Constructors

#Region " Properties "

    Public ReadOnly Property Library As Library
      Get
        Return mLibrary
      End Get
    End Property

    Public ReadOnly Property Expansions() As ExpansionCollection
      Get
        ' Loads the backing source before handing out the collection, so the caller reads filled
        ' data rather than an empty collection.
        LoadSource()
        Return mExpansions
      End Get
    End Property ' Expansions    

    Public ReadOnly Property Variables() As VariableCollection
      Get
        LoadSource()
        Return mVariables
      End Get
    End Property ' Variables

    Public ReadOnly Property Phases() As PhaseCollection
      Get
        LoadSource()
        Return mPhases
      End Get
    End Property ' Phases

    Public ReadOnly Property Subjects() As SubjectCollection
      Get
        LoadSource()
        Return mSubjects
      End Get
    End Property ' Subjects

    Public Overrides ReadOnly Property IsModified() As Boolean
      Get
        Return If(mForceModified, True, mAggregatesTracker.HasModifiedItems)
      End Get
    End Property ' IsModified

    Protected Overrides ReadOnly Property AggregatesTracker() As Util.Events.AggregatesTracker
      Get
        Return mAggregatesTracker
      End Get
    End Property ' AggregatesTracker

#End Region ' Properties

#Region " Methods "

    Public Overrides Sub SetXml(xmlString As String)

      ' Tracking is suspended for the whole reload and resumed in the Finally block, so an
      ' exception while parsing still restores it.
      SuspendModificationTracking()

      ' Clearing first makes SetXml replace the current contents rather than merge into them.
      Clear()
      Dim reader As New Xml.ElementReader(xmlString)
      Try
        While reader.Read()
          ' Option Compare Text makes these element-name tests case-insensitive. Each element is
          ' accepted only under its expected parent, so a phase element outside phases is ignored.
          If reader.CurrentElement = "wbs" AndAlso reader.ParentElement = String.Empty Then

            '
            ' Do not need any processing.
            '

          ElseIf reader.CurrentElement = "expansion" AndAlso reader.ParentElement = "expansions" Then
            ' Expansions and variables are rebuilt from their complete outer XML and tied to the
            ' owning library, while phases and subjects below keep only their attributes.
            mExpansions.Add(New Expansion(Library, reader.ReadOuterXml()))
          ElseIf reader.CurrentElement = "variable" AndAlso reader.ParentElement = "variables" Then
            mVariables.Add(New Variable(Library, reader.ReadOuterXml()))
          ElseIf reader.CurrentElement = "phase" AndAlso reader.ParentElement = "phases" Then
            mPhases.Add(reader.GetAttributes())
          ElseIf reader.CurrentElement = "subject" AndAlso reader.ParentElement = "subjects" Then
            mSubjects.Add(reader.GetAttributes())
          ElseIf reader.CurrentElement = "Signature" AndAlso reader.ParentElement = "wbs" Then
            ' The signature is attached from the whole document string, and ReadOuterXml then
            ' consumes the Signature subtree so the loop does not dispatch its children.
            AttachSignature(xmlString)
            reader.ReadOuterXml()
          End If
        End While
      Finally
        If reader IsNot Nothing Then
          reader.Dispose()
          ResumeModificationTracking()
        End If
      End Try

    End Sub ' SetXml

    Public NotOverridable Overrides Function GetUnsignedXml() As String

      Dim builder As New System.IO.StringWriter()
      Dim writer As New XmlTextWriter(builder)

      writer.Formatting = Formatting.Indented

      ' The declaration is written raw and no Signature element is produced; for example, a file
      ' holding two phases and nothing else yields the declaration and a wbs element containing
      ' only a phases element.
      writer.WriteRaw("<?xml version=""1.0""?>")
      writer.WriteStartElement("wbs")

      ' An empty or missing collection produces no wrapper element, and an item whose XML is empty
      ' is skipped.
      If mExpansions IsNot Nothing AndAlso mExpansions.Count > 0 Then
        writer.WriteStartElement("expansions")
        For Each expansion As Expansion In mExpansions
          Dim xmlString As String = expansion.GetXml()
          If xmlString IsNot Nothing AndAlso xmlString.Length > 0 Then
            ' Item XML is inserted raw, without escaping, with a line break on each side.
            writer.WriteRaw(vbCrLf & xmlString & vbCrLf)
          End If
        Next

        writer.WriteEndElement()
      End If

      If mVariables IsNot Nothing AndAlso mVariables.Count > 0 Then
        writer.WriteStartElement("variables")
        For Each variable As Variable In mVariables
          Dim xmlString As String = variable.GetXml()
          If xmlString IsNot Nothing AndAlso xmlString.Length > 0 Then
            writer.WriteRaw(vbCrLf & xmlString & vbCrLf)
          End If
        Next

        writer.WriteEndElement()
      End If

      If mPhases IsNot Nothing AndAlso mPhases.Count > 0 Then
        writer.WriteStartElement("phases")
        mPhases.WriteXml(writer)
        writer.WriteEndElement()
      End If

      If mSubjects IsNot Nothing AndAlso mSubjects.Count > 0 Then
        writer.WriteStartElement("subjects")
        mSubjects.WriteXml(writer)
        writer.WriteEndElement()
      End If

      writer.WriteEndElement()

      Return builder.ToString()
    End Function ' GetUnsignedXml

    Public Function Clone(ByVal library As Library) As WbsFile
      Return New WbsFile(Me, library)
    End Function ' Clone    

    Public Sub Copy(ByVal wbsFile As WbsFile)
      If wbsFile IsNot Nothing Then
        ' The other file's source is loaded first so that its GetXml reflects its stored contents.
        wbsFile.LoadSource(False, True)
        SetXml(wbsFile.GetXml())
        ' SetXml runs with modification tracking suspended, so this flag is what makes IsModified
        ' return True after a copy.
        mForceModified = True
      End If
    End Sub ' Copy

    Protected Overrides Function OnLoadingSource(reloading As Boolean, deep As Boolean) As Boolean
      ' Deep loading is always requested from the base, whatever the caller passed.
      Return MyBase.OnLoadingSource(reloading, True)
    End Function ' OnLoadingSource

    Private Sub Clear()
      mExpansions.Clear()
      mVariables.Clear()
      mPhases.Clear()
      mSubjects.Clear()
    End Sub ' Clear

#End Region ' Methods

  End Class ' WbsFile
End Namespace
