' Holds CerBase items, filled either from a given sequence or by having Library.GetItems run a
' per-library collector over the libraries a provider supplies, keeping only MethodologyLibrary
' and base libraries. The visibility value picks the collector: Roots returns a library's
' top-level Cers, and the other three walk the CerGroup tree recursively. Flatten reuses those
' same walks on an existing collection. Option Compare Text makes string comparisons here, as in
' Find, case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Util.Collections.HierarchicalVisibilityEnum

Namespace Methodology
<Guid("5649CC27-8F29-44B0-9752-663E886F357F")>
<ComVisible(True)>
Public Class CerCollection
  Inherits GenericCollection(Of CerBase)
  Implements ICerCollection
  REM * * * * *  DELEGATES  * * * * *
  Private Shared Function IsMethodologyLibrary(ByVal candidate As Library) As Boolean
    ' Base libraries pass this filter too, but each visibility collector below returns Nothing for
    ' any library that is not a MethodologyLibrary.
    Return TypeOf candidate Is MethodologyLibrary OrElse Library.IsBaseLibrary(candidate)
  End Function

  ''' <summary>
  ''' Maps a visibility to the per-library collector that Library.GetItems calls on each library
  ''' accepted by IsMethodologyLibrary.
  ''' </summary>
  Private Shared Function GetAppropriateCerDelegate(ByVal cerVisibility As HierarchicalVisibilityEnum) As Library.GetItemCollectionDelegate
    Select Case cerVisibility
      Case HierarchicalVisibilityEnum.All : Return AddressOf GetAllCers
      Case HierarchicalVisibilityEnum.Leaves : Return AddressOf GetLeafCers
      Case HierarchicalVisibilityEnum.Branches : Return AddressOf GetBranchCers
      Case HierarchicalVisibilityEnum.Roots : Return AddressOf GetRootCers
    End Select
  End Function

  Private Shared Function GetRootCers(ByVal library As Library) As ICollection
    Dim methCer As MethodologyLibrary = TryCast(library, MethodologyLibrary)
    ' Roots are the library's top-level Cers as they stand, with no descent into groups.
    If methCer IsNot Nothing Then Return methCer.Cers
  End Function

  Private Shared Function GetAllCers(ByVal library As Library) As ICollection
    Dim methCer As MethodologyLibrary = TryCast(library, MethodologyLibrary)
    If methCer IsNot Nothing Then Return GetAllCers(methCer.Cers, 0)
  End Function

  ''' <summary>
  ''' Pre-order walk: each item is added before its group's contents, so [G1{A, B}, C] yields G1, A,
  ''' B, C.
  ''' </summary>
  Private Shared Function GetAllCers(ByVal cers As ICollection, ByVal atDepth As Integer) As ICollection
    Dim results As New ArrayList

    If cers IsNot Nothing Then
      For Each cer As CerBase In cers
        results.Add(cer)
        Dim group As CerGroup = TryCast(cer, CerGroup)
        If group IsNot Nothing Then results.AddRange(GetAllCers(group.Cers, atDepth + 1))
      Next
    End If

    Return results
  End Function

  Private Shared Function GetLeafCers(ByVal library As Library) As ICollection
    Dim methCer As MethodologyLibrary = TryCast(library, MethodologyLibrary)
    If methCer IsNot Nothing Then Return GetLeafCers(methCer.Cers, 0)
  End Function

  ''' <summary>
  ''' Leaves are Cer items plus groups that have no children; a non-empty group is replaced by its
  ''' descendants. For [G1{A, B}, G2{}, C] the result is A, B, G2, C. Items that are neither a
  ''' CerGroup nor a Cer are dropped.
  ''' </summary>
  Private Shared Function GetLeafCers(ByVal cers As ICollection, ByVal atDepth As Integer) As ICollection
    Dim results As New ArrayList

    If cers IsNot Nothing Then
      For Each cer As CerBase In cers
        Dim group As CerGroup = TryCast(cer, CerGroup)
        If group IsNot Nothing Then
          If group.Cers.Count > 0 Then
            results.AddRange(GetLeafCers(group.Cers, atDepth + 1))
          Else
            results.Add(cer)
          End If
        ElseIf TypeOf cer Is Cer Then
          results.Add(cer)
        End If
      Next
    End If

    Return results
  End Function

  Private Shared Function GetBranchCers(ByVal library As Library) As ICollection
    Dim methCer As MethodologyLibrary = TryCast(library, MethodologyLibrary)
    If methCer IsNot Nothing Then Return GetBranchCers(methCer.Cers, 0)
  End Function

  ''' <summary>
  ''' Branches are every non-empty group at any depth, plus every item at the top level (atDepth 0)
  ''' whether or not it is a group. For [G1{A, G2{D}}, C, G3{}] the result is G1, G2, C, G3. A and D
  ''' are left out because they sit below the top level and are not groups.
  ''' </summary>
  Private Shared Function GetBranchCers(ByVal cers As ICollection, ByVal atDepth As Integer) As ICollection
    Dim results As New ArrayList

    If cers IsNot Nothing Then
      For Each cer As CerBase In cers
        Dim group As CerGroup = TryCast(cer, CerGroup)
        If group IsNot Nothing Then
          If group.Cers.Count > 0 Then
            results.Add(cer)
            results.AddRange(GetBranchCers(group.Cers, atDepth + 1))
          ElseIf atDepth = 0 Then
            results.Add(cer)
          End If
        ElseIf atDepth = 0 Then
          results.Add(cer)
        End If
      Next
    End If

    Return results
  End Function

  REM * * * * * "INSTANCE" CONSTRUCTORS * * * * *
  Public Sub New()
  End Sub
  Public Sub New(ByVal items As IEnumerable)
    MyBase.New(items)
  End Sub
  Public Sub New(ByVal librariesProvider As ILibrariesProvider, _
                 ByVal cerVisibility As HierarchicalVisibilityEnum)
    ' Passes -1 as the depth and False for ancestor search; the overloads below let callers set
    ' those two arguments themselves.
    MyBase.New(Library.GetItems(librariesProvider, -1, False, GetAppropriateCerDelegate(cerVisibility), _
                                AddressOf IsMethodologyLibrary))
  End Sub
  Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal searchAncestors As Boolean, _
                 ByVal cerVisibility As HierarchicalVisibilityEnum)
    MyBase.New(Library.GetItems(librariesProvider, -1, searchAncestors, GetAppropriateCerDelegate(cerVisibility), _
                                AddressOf IsMethodologyLibrary))
  End Sub
  Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, _
                 ByVal cerVisibility As HierarchicalVisibilityEnum)
    MyBase.New(Library.GetItems(librariesProvider, toDepth, False, GetAppropriateCerDelegate(cerVisibility), _
                                AddressOf IsMethodologyLibrary))
  End Sub
  Public Sub New(ByVal librariesProvider As ILibrariesProvider, ByVal toDepth As Integer, _
                 ByVal searchAncestors As Boolean, ByVal cerVisibility As HierarchicalVisibilityEnum)
    MyBase.New(Library.GetItems(librariesProvider, toDepth, searchAncestors, GetAppropriateCerDelegate(cerVisibility), _
                                AddressOf IsMethodologyLibrary))
  End Sub

  REM * * * * *  PROPERTIES  * * * * *
  Public Overrides ReadOnly Property Item(ByVal index As Integer) As CerBase
    Get
      Return MyBase.Item(index)
    End Get
  End Property
  Public Overrides ReadOnly Property Count() As Integer Implements ICerCollection.Count
    Get
      Return MyBase.Count
    End Get
  End Property

  REM * * * * *  FIND  * * * * *
  Public Function Find(ByVal description As String) As CerBase
    ' Searches only the top-level items and returns the first whose Description matches, ignoring
    ' case under Option Compare Text. Returns Nothing when none match.
    For Each cer As CerBase In Me
      If (cer.Description = description) Then Return cer
    Next

    Return Nothing
  End Function

  Public Function Flatten(ByVal visibility As HierarchicalVisibilityEnum) As ICollection
    Select Case visibility
      ' Applies the collector walks to this collection instead of a library. All, Leaves and
      ' Branches build new lists, Roots returns this collection itself, and any other value gives
      ' an empty array.
      Case HierarchicalVisibilityEnum.All : Return GetAllCers(Me, 0)
      Case HierarchicalVisibilityEnum.Leaves : Return GetLeafCers(Me, 0)
      Case HierarchicalVisibilityEnum.Branches : Return GetBranchCers(Me, 0)
      Case HierarchicalVisibilityEnum.Roots : Return Me
      Case Else : Return New Object() {}
    End Select
  End Function
End Class
End Namespace
