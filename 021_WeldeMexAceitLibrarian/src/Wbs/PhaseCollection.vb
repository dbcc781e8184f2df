' Maps phase codes to descriptions and can be built from attribute sets or from a walk over
' libraries. The library constructors call Library.GetItems with GetPhases, which returns each
' WbsLibrary's Phases dictionary, and with IsPotentialWbsBranch, which limits the walk to
' WbsLibrary and base libraries. WriteXml writes the same "code" and "description" attribute names
' that Add(attributes) reads, so written phases can be added back.
Option Explicit On
Option Strict On
Option Compare Text

Imports System.Xml
Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Collections

Namespace Wbs
    <ComVisible(True)> _
    <Guid("50D3E129-B15A-4911-91D5-BBDB29DA92BB")> _
    Public Class PhaseCollection
        Inherits GenericDictionary(Of String, String)
        Implements IPhaseCollection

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
            ' Overloads without toDepth walk with -1, and those without searchAncestors pass
            ' False.
            MyBase.New(Library.GetItems(librariesProvider, -1, False, AddressOf GetPhases, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, searchAncestors As Boolean)
            MyBase.New(Library.GetItems(librariesProvider, -1, searchAncestors, AddressOf GetPhases, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, toDepth As Integer)
            MyBase.New(Library.GetItems(librariesProvider, toDepth, False, AddressOf GetPhases, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, toDepth As Integer, searchAncestors As Boolean)
            MyBase.New(Library.GetItems(librariesProvider, toDepth, searchAncestors, AddressOf GetPhases, AddressOf IsPotentialWbsBranch))
        End Sub


        '=======================================================================
        ' Properties
        '=======================================================================
        Public Overrides ReadOnly Property Count As Integer Implements IPhaseCollection.Count
            Get
                Return MyBase.Count
            End Get
        End Property

        Public ReadOnly Property Description(code As String) As String Implements IPhaseCollection.Description
            Get
                Return MyBase.Item(code)
            End Get
        End Property


        '=======================================================================
        ' Methods
        '=======================================================================
        Public Overloads Overrides Sub Add(code As String, description As String)
            MyBase.Add(code, description)
        End Sub

        Public Overloads Sub Add(attributes As AttributesCollection)
            ' Reads the "code" and "description" attributes. For example, code="P1"
            ' description="Design" adds the key "P1" with the value "Design".
            MyBase.Add(attributes("code"), attributes("description"))
        End Sub

        Public Sub AddRange(phases As PhaseCollection)
            MyBase.AddRange(phases)
        End Sub

        Public Overrides Function Remove(code As String) As String
            Return MyBase.Remove(code)
        End Function

        Public Function GetCodes() As System.Collections.IList Implements IPhaseCollection.GetCodes
            ' Returns a new ArrayList copied from the keys, so changing the list leaves the
            ' collection untouched.
            Return New ArrayList(Keys)
        End Function

        Public Sub WriteXml(xmlWriter As XmlTextWriter)
            ' Writes one phase element per key but no enclosing element, so the caller must
            ' already have opened the parent. An empty collection writes nothing.
            For Each code As String In Keys
                xmlWriter.WriteStartElement("phase")
                xmlWriter.WriteAttributeString("code", code)
                xmlWriter.WriteAttributeString("description", Item(code))
                xmlWriter.WriteEndElement()
            Next
        End Sub

        Private Shared Function GetPhases(library As Library) As IDictionary
            If TypeOf library Is WbsLibrary Then
                Return CType(library, WbsLibrary).Phases
            End If

            ' Libraries that are not a WbsLibrary contribute Nothing here, even base libraries
            ' that IsPotentialWbsBranch accepts.
            Return Nothing
        End Function

        Private Shared Function IsPotentialWbsBranch(library As Library) As Boolean
            ' Rejects only libraries that are neither a WbsLibrary nor a base library.
            If Not TypeOf library Is WbsLibrary AndAlso Not Library.IsBaseLibrary(library) Then Return False
            Return True
        End Function

    End Class
End Namespace
