' Holds Appropriation items for an inflation table or appropriation set; each overridden member
' hands straight to the generic base collection, and the Find overloads run Appropriation.Find
' over this collection by code, by term, or by an id whose type says which. AppropriationCache
' builds one from its own data, then adds active-table entries whose code Find does not yet match.
Option Compare Text

Namespace Inflation

  <Runtime.InteropServices.ComVisible(True)>
  <Runtime.InteropServices.Guid("5893F309-88D9-4B7B-9B76-0FC8C1B05832")>
  Public Class AppropriationCollection
    Inherits Aceit.Util.Collections.GenericCollection(Of Appropriation)
    Implements IAppropriationCollection

    ''' <summary>
    ''' The owner argument is not passed to the base here; only the overload that takes items
    ''' forwards both owner and items.
    ''' </summary>
    Public Sub New(ByVal owner As IInflationTable)
      MyBase.New()
    End Sub

    Public Sub New(ByVal owner As AppropriationSetBase)
      MyBase.New()
    End Sub

    Public Sub New(ByVal owner As AppropriationSetBase, ByVal items As IEnumerable)
      MyBase.New(owner, items)
    End Sub

    Public Overrides ReadOnly Property Item(ByVal index As Integer) As Appropriation
      Get
        Return MyBase.Item(index)
      End Get
    End Property

    Public Overrides ReadOnly Property Count() As Integer
      Get
        Return MyBase.Count
      End Get
    End Property

    Public Overrides Function Add(ByVal appropriation As Appropriation) As Integer
      Return MyBase.Add(appropriation)
    End Function

    Public Overrides Function Remove(ByVal appropriation As Appropriation) As Integer
      Return MyBase.Remove(appropriation)
    End Function

    Public Overrides Function RemoveAt(ByVal index As Integer) As Appropriation
      Return MyBase.RemoveAt(index)
    End Function

    Public Overrides Sub Clear()
      MyBase.Clear()
    End Sub

    Public Overrides Function IndexOf(ByVal appropriation As Appropriation) As Integer
      Return MyBase.IndexOf(appropriation)
    End Function


    Public Function Find(ByVal code As Integer) As Appropriation
      Return Appropriation.Find(Me, code)
    End Function

    Public Function Find(ByVal term As String) As Appropriation
      Return Appropriation.Find(Me, term)
    End Function

    ''' <summary>
    ''' Type is passed by reference straight through to Appropriation.Find.
    ''' </summary>
    Public Function Find(ByVal id As String, ByRef type As AppropriationTypeEnum) As Appropriation
      Return Appropriation.Find(Me, id, type)
    End Function

  End Class

End Namespace
