' An ordered list of Variable objects, built from an enumerable or gathered by walking libraries,
' with lookup by name. The library constructors pass Library.GetItems the GetVariables callback,
' which returns each WbsLibrary's Variables collection, and IsPotentialWbsBranch, which limits the
' walk to WbsLibrary and base libraries.
Option Explicit On
Option Strict On
Option Compare Text

Imports System.xml
Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Collections

Namespace Wbs
    <ComVisible(True)> _
    <Guid("9FC2E642-FB5A-4A1B-9A1A-AA8178E4BB63")> _
    Public Class VariableCollection
    Inherits GenericCollection(Of Variable)
    Implements IVariableCollection

        '=======================================================================
        ' Shared Methods
        '=======================================================================
        Private Shared Function GetVariables(library As Library) As ICollection
            ' Returns an ICollection rather than a dictionary, because variables are kept as a
            ' list.
            If TypeOf library Is WbsLibrary Then
                Return CType(library, WbsLibrary).Variables
            End If

            ' Libraries other than WbsLibrary contribute Nothing, even a base library the branch
            ' test accepts.
            Return Nothing
        End Function

        Private Shared Function IsPotentialWbsBranch(library As Library) As Boolean
            ' Rejects only libraries that are neither a WbsLibrary nor a base library.
            If Not TypeOf library Is WbsLibrary AndAlso Not Library.IsBaseLibrary(library) Then Return False
            Return True
        End Function


        '=======================================================================
        ' Constructors
        '=======================================================================
        Public Sub New()
            MyBase.new()
        End Sub

        Public Sub New(Items As IEnumerable)
            MyBase.new(Items)
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider)
            ' Overloads without toDepth walk with -1, and those without searchAncestors pass
            ' False.
            MyBase.new(Library.GetItems(librariesProvider, -1, False, AddressOf GetVariables, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, searchAncestors As Boolean)
            MyBase.new(Library.GetItems(librariesProvider, -1, searchAncestors, AddressOf GetVariables, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, toDepth As Integer)
            MyBase.new(Library.GetItems(librariesProvider, toDepth, False, AddressOf GetVariables, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, toDepth As Integer, searchAncestors As Boolean)
            MyBase.new(Library.GetItems(librariesProvider, toDepth, searchAncestors, AddressOf GetVariables, AddressOf IsPotentialWbsBranch))
        End Sub


        '=======================================================================
        ' Properties
        '=======================================================================
        Public Overrides ReadOnly Property Item(index As Integer) As Variable Implements IVariableCollection.Item
            Get
                ' Read-only here, so items cannot be assigned by index through this class.
                Return MyBase.Item(index)
            End Get
        End Property

        Public Overrides ReadOnly Property Count As Integer Implements IVariableCollection.Count
            Get
                Return MyBase.Count
            End Get
        End Property


        '=======================================================================
        ' Methods
        '=======================================================================
        Public Function Find(variableName As String) As Variable Implements IVariableCollection.Find
            ' A linear scan that returns the first variable whose name matches. Option Compare
            ' Text makes the test case-insensitive, so "Cost" finds a variable named "COST". VB
            ' compares a Nothing string as empty, so Find("") matches a variable whose Name is
            ' Nothing. With no match the function returns Nothing.
            For Each Variable As Variable In Me
                If Variable.Name = variableName Then Return Variable
            Next
        End Function

    End Class
End Namespace
