Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util.Collections

Namespace Inflation

  ''' <summary>
  ''' Keeps InflationTable items for COM callers and passes every list operation straight to
  ''' GenericCollection. Tables come either from supplied items or from an InflationSetCollection,
  ''' whose sets GetInflationTables groups into tables. The constructors that take an
  ''' ILibrariesProvider build that InflationSetCollection first and then chain into the grouping
  ''' constructor, so the libraries are read while the collection is being built. Find looks up a
  ''' table by name by scanning the collection in order.
  ''' </summary>
  <ComVisible(True)> _
  <Guid("cfe28c4d-d0e8-457f-a18d-9bbd09417532")> _
  Public Class InflationTableCollection
    Inherits GenericCollection(Of InflationTable)
    Implements IInflationTableCollection


    Public Sub New()
      MyBase.New()
    End Sub
    Public Sub New(ByVal items As IEnumerable)
      MyBase.New(items)
    End Sub
    ''' <summary>
    ''' Accepts any InflationSetCollection and groups its sets into tables by name.
    ''' </summary>
    Public Sub New(ByVal appropriationSets As InflationSetCollection)
      ' appropriationSets must not be Nothing, because GetInflationTables is called on it before
      ' the base constructor runs.
      MyBase.New(appropriationSets.GetInflationTables)
    End Sub
    ''' <summary>
    ''' Reads the inflation sets from the libraries and then groups them into tables by name.
    ''' </summary>
    Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal searchAncestors As Boolean)
      Me.New(New InflationSetCollection(librariesProvider, searchAncestors))
    End Sub
    ''' <summary>
    ''' toDepth and searchAncestors are passed on unchanged, so their meaning is defined only by
    ''' InflationSetCollection.
    ''' </summary>
    Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer)
      Me.New(New InflationSetCollection(librariesProvider, toDepth))
    End Sub
    Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, ByVal searchAncestors As Boolean)
      Me.New(New InflationSetCollection(librariesProvider, toDepth, searchAncestors))
    End Sub


    ''' <summary>
    ''' None of these overrides adds behaviour; each one returns or calls the matching
    ''' GenericCollection member, so the base class's index and argument handling applies unchanged.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal index As Integer) As InflationTable
      Get
        Return MyBase.Item(index)
      End Get
    End Property

    Public Overrides ReadOnly Property Count() As Integer
      Get
        Return MyBase.Count
      End Get
    End Property

    Public Overrides Function Add(ByVal inflationTable As InflationTable) As Integer
      Return MyBase.Add(inflationTable)
    End Function

    Public Overrides Sub AddRange(ByVal items As IEnumerable)
      MyBase.AddRange(items)
    End Sub

    Public Overrides Function Insert(ByVal index As Integer, ByVal inflationTable As InflationTable) As Boolean
      Return MyBase.Insert(index, inflationTable)
    End Function

    Public Overrides Sub Move(ByVal index As Integer, ByVal inflationTable As InflationTable)
      MyBase.Move(index, inflationTable)
    End Sub

    Public Overrides Function Remove(ByVal inflationTable As InflationTable) As Integer
      Return MyBase.Remove(inflationTable)
    End Function

    Public Overrides Function RemoveAt(ByVal index As Integer) As InflationTable
      Return MyBase.RemoveAt(index)
    End Function

    Public Overrides Sub Clear()
      MyBase.Clear()
    End Sub


    ''' <summary>
    ''' Option Compare Text makes the name match ignore case. Returns the first match, or Nothing
    ''' when no table has that name.
    ''' </summary>
    Public Function Find(ByVal name As String) As InflationTable
      ' The cost grows with Count. For example, if one table is named "CPI" and a later one "cpi",
      ' Find("Cpi") returns the table with the lower index.
      For Each table As InflationTable In Me
        If table.Name = name Then
          Return table
        End If
      Next
    End Function

    ''' <summary>
    ''' IndexOf uses the base class's own matching, not the case-insensitive name test in Find.
    ''' </summary>
    Public Overrides Function IndexOf(ByVal inflationTable As InflationTable) As Integer
      Return MyBase.IndexOf(inflationTable)
    End Function

  End Class

End Namespace
