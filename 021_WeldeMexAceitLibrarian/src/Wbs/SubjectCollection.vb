' Maps subject keywords to descriptions and can be built from attribute sets or by walking
' libraries. The library constructors pass Library.GetItems the GetSubjects callback, which
' returns each WbsLibrary's Subjects dictionary, and IsPotentialWbsBranch, which confines the walk
' to WbsLibrary and base libraries. WriteXml writes the "keyword" and "description" attribute
' names that Add(attributes) reads back.
Option Explicit On
Option Strict On
Option Compare Text

Imports System.xml
Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Collections

Namespace Wbs
    <ComVisible(True)> _
    <Guid("346CB8D8-21DD-4B24-913D-03D4F6E129C2")> _
    Public Class SubjectCollection
        Inherits GenericDictionary(Of String, String)
        Implements ISubjectCollection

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
            ' Overloads without toDepth use -1, and those without searchAncestors use False.
            MyBase.New(Library.GetItems(librariesProvider, -1, False, AddressOf GetSubjects, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, searchAncestors As Boolean)
            MyBase.New(Library.GetItems(librariesProvider, -1, searchAncestors, AddressOf GetSubjects, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, toDepth As Integer)
            MyBase.New(Library.GetItems(librariesProvider, toDepth, False, AddressOf GetSubjects, AddressOf IsPotentialWbsBranch))
        End Sub

        Public Sub New(librariesProvider As ILibrariesProvider, toDepth As Integer, searchAncestors As Boolean)
            MyBase.New(Library.GetItems(librariesProvider, toDepth, searchAncestors, AddressOf GetSubjects, AddressOf IsPotentialWbsBranch))
        End Sub


        '=======================================================================
        ' Properties
        '=======================================================================
        Public Overrides ReadOnly Property Count As Integer Implements ISubjectCollection.Count
            Get
                Return MyBase.Count
            End Get
        End Property

        Public ReadOnly Property Description(keyword As String) As String Implements ISubjectCollection.Description
            Get
                Return MyBase.Item(keyword)
            End Get
        End Property


        '=======================================================================
        ' Methods
        '=======================================================================
        Public Overloads Overrides Sub Add(keyword As String, description As String)
            MyBase.Add(keyword, description)
        End Sub

        Public Overloads Sub Add(attributes As AttributesCollection)
            ' Takes the "keyword" and "description" attributes. For example, keyword="Civil"
            ' description="Civil works" stores the key "Civil" with the value "Civil works".
            MyBase.Add(attributes("keyword"), attributes("description"))
        End Sub

        Public Sub AddRange(subjects As SubjectCollection)
            MyBase.AddRange(subjects)
        End Sub

        Public Overrides Function Remove(keyword As String) As String
            Return MyBase.Remove(keyword)
        End Function

        Public Function GetKeywords() As System.Collections.IList Implements ISubjectCollection.GetKeywords
            ' Builds a fresh ArrayList from the keys, so edits to the returned list do not reach
            ' the collection.
            Return New ArrayList(Keys)
        End Function

        Public Sub WriteXml(xmlWriter As XmlTextWriter)
            ' Writes one subject element per keyword and no wrapper, so the caller supplies the
            ' enclosing element. An empty collection produces no output.
            For Each keyword As String In Keys
                xmlWriter.WriteStartElement("subject")
                xmlWriter.WriteAttributeString("keyword", keyword)
                xmlWriter.WriteAttributeString("description", Item(keyword))
                xmlWriter.WriteEndElement()
            Next
        End Sub

        Private Shared Function GetSubjects(library As Library) As IDictionary
            If TypeOf library Is WbsLibrary Then
                Return CType(library, WbsLibrary).Subjects
            End If

            ' A library that is not a WbsLibrary gives Nothing, even when it is a base library
            ' that IsPotentialWbsBranch lets through.
            Return Nothing
        End Function

        Private Shared Function IsPotentialWbsBranch(library As Library) As Boolean
            ' Only libraries that are neither a WbsLibrary nor a base library are rejected.
            If Not TypeOf library Is WbsLibrary AndAlso Not Library.IsBaseLibrary(library) Then Return False
            Return True
        End Function


    End Class
End Namespace
