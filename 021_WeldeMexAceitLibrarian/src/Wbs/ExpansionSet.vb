' Holds one library's set of expansions as a signed XML data object, loads it lazily from its
' source, and gathers such sets from a tree of libraries into a keyed collection. SetXml parses an
' "expansions" document into Expansion objects, and GetUnsignedXml writes those objects back out.
' Reading the Expansions property first loads the source, and OnLoadingSource forces that load to
' be deep whatever the caller asked. IsModified combines the properties tracker, the aggregates
' tracker and a force flag that Copy raises. ExpansionSetCollection is filled by walking libraries
' and taking each WbsLibrary's ExpansionSets dictionary.
Option Explicit On
Option Strict On
Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Events
Imports WeldeMex.Aceit.Workspace

Namespace Wbs
    <ComVisible(True)> _
    <Guid("A1914CEA-C8AE-43C5-BBDE-B3636AA88544")> _
    Partial Public Class ExpansionSet
        Inherits SignedXmlDataObjectBase
        Implements IExpansionSet, ISourceEvents

        Public Event Reloading As ISourceEvents.ReloadingEventHandler Implements ISourceEvents.Reloading

        ''' <summary>
        ''' Library this set belongs to. Clone gives the new copy whatever library it is handed
        ''' instead.
        ''' </summary>
        Private mLibrary As Library

        ''' <summary>
        ''' Set only by Copy, from the source set. Otherwise it is only read through IsSystem.
        ''' </summary>
        Private mIsSystem As Boolean
        ''' <summary>
        ''' The getter reads this field directly. The Id setter writes it through the properties
        ''' tracker so the change counts toward IsModified, but Copy assigns it directly without
        ''' tracking.
        ''' </summary>
        Private mId As String

        ''' <summary>
        ''' Filled by SetXml. It must be non-null before SetXml or Clear runs, because both call
        ''' into it without a check.
        ''' </summary>
        Private mExpansions As ExpansionCollection

        ''' <summary>
        ''' The overridden tracker properties return these same instances, so the base class and
        ''' IsModified consult one shared pair of trackers.
        ''' </summary>
        Protected mPropertiesTracker As PropertiesTracker
        Protected mAggregatesTracker As AggregatesTracker

        ''' <summary>
        ''' Raised only by Copy. It makes IsModified report True even when neither tracker saw a
        ''' change, because Copy loads its content through SetXml while tracking is suspended.
        ''' </summary>
        Private mForceModified As Boolean


        '=======================================================================
        ' Constructors
        '=======================================================================
        Public Sub New(expansionSet As ExpansionSet)
            ' Delegates to the two-argument constructor with no library. Clone uses that
            ' constructor when it has a library to pass.
            Me.New(expansionSet, Nothing)
        End Sub

        '=======================================================================
        ' Properties
        '=======================================================================
        Public ReadOnly Property Library As Library
            Get
                Return mLibrary
            End Get
        End Property

        Public ReadOnly Property IsSystem As Boolean
            Get
                Return mIsSystem
            End Get
        End Property

        ''' <summary>
        ''' Overridden only to forward both accessors to the base property. The getter returns its
        ''' value by assigning to the property name.
        ''' </summary>
        Public Overrides Property Source As Workspace.SourceBase
            Get
                Source = MyBase.Source
            End Get
            Set(value As Workspace.SourceBase)
                MyBase.Source = value
            End Set
        End Property

        '=======================================================================
        ' Public Interface of ExpansionSet
        '=======================================================================
        Public Property Id As String Implements IExpansionSet.Id
            Get
                Return mId
            End Get
            Set(value As String)
                ' Goes through the tracker rather than assigning mId directly, so
                ' HasModifiedValues can reflect the change.
                mPropertiesTracker.SetValue(mId, value)
            End Set
        End Property

        Public ReadOnly Property Expansions As ExpansionCollection Implements IExpansionSet.Expansions
            Get
                ' Loads the source before handing out the collection, so callers see the parsed
                ' expansions rather than an empty or stale list.
                LoadSource()
                Return mExpansions
            End Get
        End Property


        '=======================================================================
        ' Public Interface inherited from ModifiedObjectBase
        '=======================================================================
        Public Overrides Function GetUnsignedXml() As String
            ' Serializes only the in-memory list and never calls LoadSource. An unloaded set
            ' therefore produces just an empty expansions element.
            Dim stringWriter As StringWriter = New StringWriter()
            Dim xmlWriter As XmlTextWriter = New XmlTextWriter(stringWriter)

            xmlWriter.Formatting = Formatting.Indented

            ' Written raw so the declaration appears exactly as given, at the start of the output.
            xmlWriter.WriteRaw("<?xml version=""1.0""?>")

            xmlWriter.WriteStartElement("expansions")

            ' A null or empty list skips the loop, but the root element is still written.
            If (Not mExpansions Is Nothing AndAlso mExpansions.Count > 0) Then
                For Each expansion As Expansion In mExpansions

                    Dim xml As String = expansion.GetXml()
                    If (Not xml Is Nothing AndAlso xml.Length > 0) Then
                        ' Each fragment is inserted raw between line breaks, so the writer neither
                        ' escapes nor checks it. Expansions that return null or empty XML are left
                        ' out: three expansions where one returns "" give two child fragments.
                        xmlWriter.WriteRaw(vbCrLf & xml & vbCrLf)
                    End If
                Next
            End If

            xmlWriter.WriteEndElement()

            Return stringWriter.ToString()
        End Function

        Public Overrides Sub SetXml(ByVal xmlString As String)
            ' Tracking is suspended so that rebuilding the list does not mark the set as modified.
            ' The Finally block turns it back on.
            SuspendModificationTracking()

            ' The current expansions are dropped first, so SetXml replaces the list rather than
            ' merging into it.
            Me.Clear()

            Dim elementReader As ElementReader = New ElementReader(xmlString)

            Try
                Do While elementReader.Read()
                    ' Option Compare Text makes these name tests case-insensitive. Only expansion
                    ' elements directly under an expansions element are taken; one nested deeper
                    ' is ignored.
                    If elementReader.CurrentElement = "expansion" AndAlso elementReader.ParentElement = "expansions" Then
                        ' Each Expansion receives this set as its owner, plus its own outer XML.
                        Me.mExpansions.Add(New Expansion(Me, elementReader.ReadOuterXml()))
                    End If
                Loop

            Finally
                ' Runs even when parsing throws, so the reader is released and tracking resumes.
                ' In that case the list may be only partly rebuilt.
                elementReader.Dispose()
                ResumeModificationTracking()
            End Try
        End Sub

        '=======================================================================
        ' Public Interface of Expansion Set
        '=======================================================================
        Public Function Clone(library As Library) As ExpansionSet
            ' Returns a copy bound to the given library, built by the copying constructor.
            Return New ExpansionSet(Me, library)
        End Function


        '=======================================================================
        'Properties Tracker
        '=======================================================================
        Protected Overrides ReadOnly Property PropertiesTracker As PropertiesTracker
            Get
                Return mPropertiesTracker
            End Get
        End Property

        '=======================================================================
        ' Aggregates tracker
        '=======================================================================
        Protected Overrides ReadOnly Property AggregatesTracker As AggregatesTracker
            Get
                Return mAggregatesTracker
            End Get
        End Property


        '=======================================================================
        ' Public Interface of ExpansionSet
        '=======================================================================
        Public Overrides ReadOnly Property IsModified As Boolean Implements IExpansionSet.IsModified
            Get
                ' All three checks must be clear for False: the force flag, the properties tracker
                ' and the aggregates tracker.
                If Not mForceModified AndAlso Not mPropertiesTracker.HasModifiedValues AndAlso Not mAggregatesTracker.HasModifiedItems Then
                    Return False
                End If

                Return True
            End Get
        End Property


        Public Overloads Sub Copy(expansionSet As ExpansionSet)
            ' A null argument leaves this set unchanged.
            If expansionSet Is Nothing Then Exit Sub

            mIsSystem = expansionSet.IsSystem
            ' IsSystem and Id are written straight to the fields, so these writes are not tracked;
            ' mForceModified covers them instead.
            mId = expansionSet.Id

            MyBase.Copy(expansionSet)
            'extra (in case it is unloaded with tracking events on)
            expansionSet.LoadSource(False, True)
            ' The source set was loaded just before, so GetXml includes its expansions. SetXml
            ' then replaces this set's list with parsed copies of them.
            SetXml(expansionSet.GetXml)
            ' Set last, because SetXml ran with tracking suspended and left both trackers unaware
            ' of the copied content.
            mForceModified = True
        End Sub


        ' special XML <-> (from file/database/other source) deserialization methods to be used in Load.

        Protected Overrides Function OnLoadingSource(reloading As Boolean, deep As Boolean) As Boolean
            'This code forces a deep load even if the source object was shallow loaded
            Return MyBase.OnLoadingSource(reloading, True)
        End Function

        Private Sub Clear()
            ' Only the expansions list is emptied. Id and IsSystem keep their values.
            mExpansions.Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Dictionary of expansion sets keyed by string. Its library constructors merge the
    ''' ExpansionSets dictionary of every WbsLibrary that Library.GetItems visits.
    ''' </summary>
    <ComVisible(True)> _
    <Guid("BCDB9932-068C-4884-8A7D-0F1D2F7FEB81")> _
    Public Class ExpansionSetCollection
        Inherits Util.Collections.GenericDictionary(Of String, ExpansionSet)
        Implements IExpansionSetCollection

        '=======================================================================
        ' Constructors
        '=======================================================================
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(dictionary As IDictionary)
            MyBase.New(dictionary)
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider)
            ' Overloads without toDepth pass -1, and those without searchAncestors pass False.
            ' GetExpansionSets supplies each library's items, and IsPotentialWbsBranch decides
            ' which libraries the walk accepts.
            MyBase.New(Library.GetItems(librariesProvider, -1, False, AddressOf GetExpansionSets, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, searchAncestors As Boolean)
            MyBase.New(Library.GetItems(librariesProvider, -1, searchAncestors, AddressOf GetExpansionSets, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, toDepth As Integer)
            MyBase.New(Library.GetItems(librariesProvider, toDepth, False, AddressOf GetExpansionSets, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, toDepth As Integer, searchAncestors As Boolean)
            MyBase.New(Library.GetItems(librariesProvider, toDepth, searchAncestors, AddressOf GetExpansionSets, AddressOf IsPotentialWbsBranch))
        End Sub


        '=======================================================================
        ' Properties
        '=======================================================================
        Public Overrides Property Item(id As String) As ExpansionSet Implements IExpansionSetCollection.Item
            Get
                Return MyBase.Item(id)
            End Get
            Set(value As ExpansionSet)
                MyBase.Item(id) = value
            End Set
        End Property

        '=======================================================================
        ' Methods
        '=======================================================================
        Public Overrides Sub Add(id As String, expansionSet As ExpansionSet)
            MyBase.Add(id, expansionSet)
        End Sub

        Public Sub AddRange(expansionSets As ExpansionSetCollection)
            MyBase.AddRange(expansionSets)
        End Sub

        Public Overrides Function Remove(id As String) As ExpansionSet
            Return MyBase.Remove(id)
        End Function

        Private Shared Function GetExpansionSets(library As Library) As IDictionary
            ' Any library that is not a WbsLibrary returns Nothing here. So a base library that
            ' passes IsPotentialWbsBranch but is not a WbsLibrary adds no sets.
            If TypeOf library Is WbsLibrary Then
                Return CType(library, WbsLibrary).ExpansionSets
            End If

            Return Nothing
        End Function

        Private Shared Function IsPotentialWbsBranch(library As Library) As Boolean
            ' Rejects only libraries that are neither a WbsLibrary nor a base library.
            If Not TypeOf library Is WbsLibrary AndAlso Not Library.IsBaseLibrary(library) Then Return False
            Return True
        End Function

    End Class
End Namespace
