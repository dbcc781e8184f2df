' Typed collection of inflation sets that can be filled by walking libraries from an
' ILibrariesProvider and then regrouped into inflation tables. The library-walking constructors
' pass Library.GetItems a predicate that chooses which libraries count and a selector that pulls
' each library's sets. Depth and ancestor search default to -1 and False when not given.
' GetInflationTables groups the sets by table name and builds one InflationTable per group.
Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Filtering

Namespace Inflation

  <ComVisible(True)> _
  <Guid("a2943b9e-d712-4381-94c7-3458158f5258")> _
  Public Class InflationSetCollection
    Inherits GenericCollection(Of InflationSet)
    Implements IInflationSetCollection

    ''' <summary>
    ''' Accepts inflation libraries and base libraries and rejects any other library type.
    ''' </summary>
    Private Shared Function IsInflationLibrary(ByVal candidate As Library) As Boolean
      If TypeOf candidate IsNot InflationLibrary AndAlso Not Library.IsBaseLibrary(candidate) Then
        Return False
      Else
        Return True
      End If
    End Function
    ''' <summary>
    ''' Only an InflationLibrary supplies sets; a base library passes IsInflationLibrary but yields
    ''' Nothing here.
    ''' </summary>
    Private Shared Function GetInflationSets(ByVal candidate As Library) As ICollection
      If TypeOf candidate Is InflationLibrary Then
        Return DirectCast(candidate, InflationLibrary).InflationSets
      Else
        Return Nothing
      End If
    End Function


    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal items As IEnumerable)
      MyBase.New(items)
    End Sub
    Public Sub New(ByVal librariesProvider As ILibrariesProvider)
      MyBase.New(Library.GetItems(librariesProvider, -1, False, _
                                  AddressOf InflationSetCollection.GetInflationSets, _
                                  AddressOf InflationSetCollection.IsInflationLibrary))
    End Sub
    Public Sub New(ByVal librariesProvider As ILibrariesProvider, _
                   ByVal searchAncestors As Boolean)
      MyBase.New(Library.GetItems(librariesProvider, -1, searchAncestors, _
                                  AddressOf InflationSetCollection.GetInflationSets, _
                                  AddressOf InflationSetCollection.IsInflationLibrary))
    End Sub
    Public Sub New(ByVal librariesProvider As ILibrariesProvider, _
                   ByVal toDepth As Integer)
      MyBase.New(Library.GetItems(librariesProvider, toDepth, False, _
                                  AddressOf InflationSetCollection.GetInflationSets, _
                                  AddressOf InflationSetCollection.IsInflationLibrary))
    End Sub
    Public Sub New(ByVal librariesProvider As ILibrariesProvider, _
                   ByVal toDepth As Integer, _
                   ByVal searchAncestors As Boolean)
      MyBase.New(Library.GetItems(librariesProvider, toDepth, searchAncestors, _
                                  AddressOf InflationSetCollection.GetInflationSets, _
                                  AddressOf InflationSetCollection.IsInflationLibrary))
    End Sub

    ''' <summary>
    ''' The Item, Count, Add, Remove, RemoveAt, Clear and IndexOf overrides only forward to the
    ''' generic base and expose typed members through IInflationSetCollection.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal index As Integer) As InflationSet
      Get
        Return MyBase.Item(index)
      End Get
    End Property

    Public Overrides ReadOnly Property Count() As Integer
      Get
        Return MyBase.Count
      End Get
    End Property

    Public Overrides Function Add(ByVal inflationSet As InflationSet) As Integer
      Return MyBase.Add(inflationSet)
    End Function

    Public Overrides Function Remove(ByVal inflationSet As InflationSet) As Integer
      Return MyBase.Remove(inflationSet)
    End Function

    Public Overrides Function RemoveAt(ByVal index As Integer) As InflationSet
      Return MyBase.RemoveAt(index)
    End Function

    Public Overrides Sub Clear()
      MyBase.Clear()
    End Sub

    Public Overrides Function IndexOf(ByVal inflationSet As InflationSet) As Integer
      Return MyBase.IndexOf(inflationSet)
    End Function


    ''' <summary>
    ''' Sets are grouped by the value InflationTableNameProvider returns, so sets whose table names
    ''' are A, A and B give two tables, the first holding two sets. Each table's AsOfDate becomes
    ''' the latest of its revisions. Reading Revisions computes them unfiltered first, and the new
    ''' date then marks the table for a rebuild on its next read. Returns an empty collection when
    ''' no groups come back.
    ''' </summary>
    Public Function GetInflationTables() As InflationTableCollection
      Dim inflationTables As New InflationTableCollection

      Dim groups As ICollection = FilterDistinct.GetGroups(Me, New InflationTableNameProvider)

      If groups IsNot Nothing Then
        For Each grp As DistinctItemGroup In groups
          Dim table As New InflationTable(CStr(grp.DistinctValue))
          table.InflationSets.AddRange(grp)
          table.AsOfDate = DateTimeFilterNode.GetDateTime(table.Revisions, TemporalSelectionMethodEnum.Latest)

          inflationTables.Add(table)
        Next
      End If

      Return inflationTables
    End Function

  End Class

End Namespace
