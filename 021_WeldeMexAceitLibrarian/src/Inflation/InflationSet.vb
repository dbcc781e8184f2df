' Base for aceIT data objects that hold a list of inflation data items and read and write them as
' signed XML. Subclasses supply the root and item element names and the factory, clone, add, find
' and clear operations, and this class drives loading and saving through them. A shallow source
' load reads only the root element's attributes. SetXml parses the whole document and reloads in
' place any existing item that FindItem matches, so outside references to it stay valid. Option
' Compare Text makes the string = and <> comparisons here, including element-name checks,
' case-insensitive.
Option Compare Text

Imports System.Xml
Imports System.IO
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Workspace
Imports WeldeMex.Aceit.Packager

Namespace Inflation

  ''' <summary>
  ''' Represents an aceIT data object that contains a collection of inflation data
  ''' objects.
  ''' </summary>
  <ComVisible(True)> _
  <Guid("19c3649b-c075-4718-ab19-0886b805f500")> _
  Partial Public MustInherit Class InflationSet
    Inherits SignedXmlDataObjectBase
    Implements IInflationSet, ISourceEvents, IHasSource

    Private mName As String

    ''' <summary>
    ''' Item list that LoadData, Copy and GetUnsignedXml work on; subclasses fill and empty it
    ''' through AddItem and ClearItems.
    ''' </summary>
    Private mItems As ICollection
    ''' <summary>
    ''' Backs IsModified and is handed to the base class through the AggregatesTracker override.
    ''' </summary>
    Private mAggregatesTracker As Util.Events.AggregatesTracker


    ''' <summary>
    ''' The root element to use when serializing this object to XML.
    ''' </summary>
    Protected MustOverride ReadOnly Property XmlRootElementName As String
    ''' <summary>
    ''' The element that contains the data for each item in the collection when 
    ''' serializing this object to XML.
    ''' </summary>
    Protected MustOverride ReadOnly Property XmlItemElementName As String




    ''' <summary>
    ''' Creates an InflationData object of the appropriate type, based upon the 
    ''' provided XML data.
    ''' </summary>
    Protected MustOverride Function ItemFactory(ByVal xmlString As String) As InflationData
    ''' <summary>
    ''' Clones the specified inflation data, adding it to the collection.
    ''' </summary>
    Protected MustOverride Function ItemClone(ByVal data As InflationData) As InflationData
    ''' <summary>
    ''' Adds the specified inflation data object to this object's collection.
    ''' </summary>
    Protected MustOverride Sub AddItem(ByVal data As InflationData)
    ''' <summary>
    ''' If the specified inflation data object exists within the specified
    ''' collection, returns the item from the collection.  Otherwise, returns
    ''' nothing.
    ''' </summary>
    Protected MustOverride Function FindItem(ByVal list As ICollection, ByVal data As InflationData) As InflationData
    ''' <summary>
    ''' Clears this object's items collection.
    ''' </summary>
    Protected MustOverride Sub ClearItems()


    ''' <summary>
    ''' Raised by HandleModifiedSource before a changed source is reloaded; a handler that sets
    ''' Cancel keeps the current in-memory data.
    ''' </summary>
    Public Event Reloading(ByVal sender As Object, ByVal e As Util.Events.CancelEventArgs) Implements ISourceEvents.Reloading


    Public Sub New()
      Me.Initialize()
    End Sub
    ''' <summary>
    ''' Copy runs only after the parameterless constructor has called Initialize.
    ''' </summary>
    Public Sub New(ByVal inflationSet As InflationSet)
      Me.New()
      Me.Copy(inflationSet)
    End Sub
    Public Sub New(ByVal name As String)
      Me.New()
      mName = name
    End Sub
    ''' <summary>
    ''' Passes the source to the base before Initialize runs, rather than chaining to the
    ''' parameterless constructor as the name and copy constructors do.
    ''' </summary>
    Public Sub New(ByVal source As SourceBase)
      MyBase.new(source)
      Me.Initialize()
    End Sub
    Public Sub New(ByVal name As String, ByVal source As SourceBase)
      Me.New(source)
      mName = name
    End Sub


    Public Overridable Property Name() As String Implements IInflationSet.Name
      Get
        Return mName
      End Get
      Set(ByVal value As String)
        mName = value
      End Set
    End Property

    Public Overrides Property Source() As SourceBase Implements IHasSource.Source
      Get
        Return MyBase.Source
      End Get
      Set(ByVal value As SourceBase)
        MyBase.Source = value
      End Set
    End Property

    ''' <summary>
    ''' Depends solely on the aggregates tracker's HasModifiedItems.
    ''' </summary>
    Public Overrides ReadOnly Property IsModified() As Boolean
      Get
        Return mAggregatesTracker.HasModifiedItems
      End Get
    End Property


    ''' <summary>
    ''' Gets the enumerable collection of inflation data objects held by this object.
    ''' </summary>
    Public Overridable ReadOnly Property Data() As ICollection
      Get
        ' Asks the base class to load from the source before handing out the list, so callers see
        ' data read from it.
        MyBase.LoadSource(False, True)
        Return mItems
      End Get
    End Property

    Protected Overrides ReadOnly Property AggregatesTracker() As Util.Events.AggregatesTracker
      Get
        Return mAggregatesTracker
      End Get
    End Property

    ''' <summary>
    ''' Routes straight to the full parser, so setting XML replaces attributes and items and can
    ''' attach a signature.
    ''' </summary>
    Public Overrides Sub SetXml(ByVal xmlString As String)
      Me.LoadData(xmlString)
    End Sub
    ''' <summary>
    ''' Builds the document by hand: a raw XML declaration, the root element with subclass
    ''' attributes, then each item's own GetXml output pasted raw between CRLF pairs. Items that are
    ''' not XmlDataObjectBase, or whose XML is an empty string, are left out. Reads mItems directly,
    ''' so calling it does not trigger a source load.
    ''' </summary>
    Public Overrides Function GetUnsignedXml() As String
      Dim attributes As AttributesCollection
      Dim sw As New StringWriter
      Dim w As New XmlTextWriter(sw)
      w.Formatting = Formatting.Indented

      w.WriteRaw("<?xml version=" & Chr(34) & "1.0" & Chr(34) & "?>")
      w.WriteStartElement(Me.XmlRootElementName)

      attributes = Me.GetAttributes
      If (attributes IsNot Nothing) Then
        attributes.Write(w)
      End If

      For Each obj As Object In mItems
        If (TypeOf obj Is XmlDataObjectBase) Then
          With CType(obj, XmlDataObjectBase)
            Dim itemXml As String = .GetXml
            If itemXml <> String.Empty Then
              w.WriteRaw(Chr(13) & Chr(10) & itemXml & Chr(13) & Chr(10))
            End If
          End With
        End If
      Next

      w.WriteEndElement()
      Return sw.ToString
    End Function

    ''' <summary>
    ''' Takes the other set's Name and passes a clone of each non-Nothing item to AddItem; no
    ''' ClearItems call comes first. Passing Nothing does nothing.
    ''' </summary>
    Public Overridable Sub Copy(ByVal inflationSet As InflationSet)
      If inflationSet IsNot Nothing Then
        Me.Name = inflationSet.Name

        For Each dataItem As InflationData In inflationSet.Data
          If dataItem IsNot Nothing Then
            AddItem(Me.ItemClone(dataItem))
          End If
        Next
      End If
    End Sub

    Public Overrides Sub Commit()
      MyBase.Commit()
    End Sub

    ''' <summary>
    ''' The reload is skipped entirely when a Reloading handler cancels; otherwise any exception
    ''' from the base reload is shown in a message box and not rethrown.
    ''' </summary>
    Protected Overrides Sub HandleModifiedSource(timestamp As Date)
      Dim e As New Util.Events.CancelEventArgs(Me)

      RaiseEvent Reloading(Me, e)

      If Not e.Cancel Then
        Try
          MyBase.HandleModifiedSource(timestamp)
        Catch ex As Exception
          MsgBox(ex.ToString)
        End Try
      End If
    End Sub

    ''' <summary>
    ''' Returns True when the base handled the load. Otherwise a shallow load reads only the root
    ''' attributes, and a deep load returns False, since Nothing converts to False.
    ''' </summary>
    Protected Overrides Function OnLoadingSource(ByVal reloading As Boolean, ByVal deep As Boolean) As Boolean
      If MyBase.OnLoadingSource(reloading, deep) Then
        Return True

      ElseIf Not deep Then
        Return Me.LoadAttributes

      Else
        Return Nothing
      End If
    End Function
    Private Function LoadAttributes() As Boolean
      If (MyBase.Source IsNot Nothing) Then
        Return Me.LoadAttributes(MyBase.Source.GetData(Me.Encoding))
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' Calls Clear first, so items are emptied even when the root does not match. Only the first
    ''' element is examined; if its name is not XmlRootElementName the function ends without a
    ''' Return and yields False.
    ''' </summary>
    Private Function LoadAttributes(ByVal xmlString As String) As Boolean
      Me.Clear()
      Using r As New ElementReader(xmlString)

        If r.Read AndAlso r.CurrentElement = Me.XmlRootElementName Then
          SetAttributes(r.GetAttributes)
          Return True
        End If
      End Using
    End Function
    Private Function LoadData() As Boolean
      If (MyBase.Source IsNot Nothing) Then
        Return Me.LoadData(MyBase.Source.GetData(Me.Encoding))
      Else
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' Modification tracking is suspended so rebuilding the list is not recorded as an edit; the
    ''' Finally block resumes it even when parsing throws.
    ''' </summary>
    Private Function LoadData(ByVal xmlString As String) As Boolean
      Me.SuspendModificationTracking()

      Dim r As ElementReader
      ' Snapshot of the current items, taken before clearing, used to find objects that can be
      ' reloaded in place.
      Dim prevItems As New ArrayList(mItems)
      Me.ClearItems()
      Me.Clear()

      r = New ElementReader(xmlString)
      Try

        While r.Read
          ' The root is recognised only when it has no parent element, and items only as direct
          ' children of the root, so nested elements with the same names are ignored.
          If (r.CurrentElement = Me.XmlRootElementName AndAlso r.ParentElement = String.Empty) Then
            Me.SetAttributes(r.GetAttributes)

          ElseIf (r.CurrentElement = Me.XmlItemElementName AndAlso r.ParentElement = Me.XmlRootElementName) Then
            Dim attributes As AttributesCollection = r.GetAttributes
            Dim itemXml As String = r.ReadOuterXml

            Dim found As InflationData
            Dim item As InflationData = Me.ItemFactory(itemXml)

            ' When a match exists, ItemFactory's object serves only as a search key. Removing the
            ' match from prevItems stops a second element with the same identity from reusing the
            ' same object; that element gets its own new item instead.
            found = Me.FindItem(prevItems, item)

            If (found IsNot Nothing) Then
              CType(found, XmlDataObjectBase).SetXml(itemXml)
              prevItems.Remove(found)
              Me.AddItem(found)
            Else
              Me.AddItem(item)
            End If

          ElseIf (r.CurrentElement = "Signature" AndAlso r.ParentElement = Me.XmlRootElementName) Then
            ' The signature is attached from the whole document string, and ReadOuterXml moves
            ' past the Signature subtree so its children are not visited.
            MyBase.AttachSignature(xmlString)
            r.ReadOuterXml()
          End If
        End While

      Finally
        If r IsNot Nothing Then
          r.Dispose()
        End If
        Me.ResumeModificationTracking()
      End Try

      ' Returns True whenever parsing completes, whether or not the root element was found.
      Return True
    End Function


    ''' <summary>
    ''' Subclasses override GetAttributes and SetAttributes to carry their own root attributes; the
    ''' base writes none and ignores whatever is read.
    ''' </summary>
    Protected Overridable Function GetAttributes() As AttributesCollection
      Return New AttributesCollection
    End Function
    Protected Overridable Sub SetAttributes(ByVal attributes As AttributesCollection)
    End Sub

    ''' <summary>
    ''' By default only empties items; overrides can also reset other fields, and LoadAttributes and
    ''' LoadData call it to start from a blank state.
    ''' </summary>
    Protected Overridable Sub Clear()
      Me.ClearItems()
    End Sub

    Protected Overridable Function GetItemCollection() As ICollection
      Return New Util.Collections.GenericCollection(Of InflationData)
    End Function

  End Class

End Namespace
