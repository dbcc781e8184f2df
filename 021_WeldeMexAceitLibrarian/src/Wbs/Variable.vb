' A named variable with a description, a definition keyword and a set of fields keyed by
' FieldIdEnum, read and written as a single "variable" XML element. SetXml and the attributes
' constructor both go through SetAttributes, which fills every field at once; GetXml and
' GetAttributes do the reverse. Property setters go through the properties tracker, the field
' collection is handed to the aggregates tracker, and IsModified combines the two. Loading
' suspends tracking or bypasses the trackers, so parsed values do not count as edits.
Option Explicit On
Option Strict On
Option Compare Text

Imports System.IO
Imports System.Xml
Imports System.Runtime.InteropServices

Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Util.Events

Namespace Wbs
    <ComVisible(True)> _
    <Guid("BCC5B978-21F8-41FB-920C-70D9CF293241")> _
    Public Class Variable
        Inherits ModifiedObjectBase
        Implements IVariable, IUniqueIdentifier, IDescription, IDefinitionKeyword, IFields

        'Programmatic fields
        Private mLibrary As Library

        Private mName As String
        Private mDescription As String
        Private mDefinitionKeyword As String
        Private mFields As New FieldCollection

        Private mPropertiesTracker As New PropertiesTracker(Me, AddressOf OnModified)
        ''' <summary>
        ''' Field initializers run in declaration order, so mFields already exists when it is handed
        ''' to this tracker. Declaring mFields below this line would pass Nothing instead.
        ''' </summary>
        Private mAggregatesTracker As New AggregatesTracker(Me, AddressOf OnModified, mFields)

        '=======================================================================
        ' Constructors
        '=======================================================================
        Public Sub New()
            MyBase.New()
        End Sub


        Public Sub New(library As Library)
            MyBase.New()
            mLibrary = library
        End Sub

        Public Sub New(library As Library, attributes As AttributesCollection)
            Me.New(library)
            ' SetAttributes assigns the fields directly, so this constructor does not go through
            ' the properties tracker.
            SetAttributes(attributes)
        End Sub

        Public Sub New(library As Library, xmlString As String)
            Me.New(library)
            SetXml(xmlString)
        End Sub

        '=======================================================================
        ' Properties
        '=======================================================================
        Public ReadOnly Property Library As Library Implements IVariable.Library
            Get
                Return mLibrary
            End Get
        End Property

        Public Property Name As String Implements IUniqueIdentifier.Value, IVariable.Name
            Get
                Return mName
            End Get
            Set(value As String)
                ' A Nothing name is ignored and the current name stays, while an empty string is
                ' stored.
                If value Is Nothing Then Exit Property
                mPropertiesTracker.SetValue(mName, value)
            End Set
        End Property

        Public Property Description As String Implements IDescription.Value, IVariable.Description
            Get
                Return mDescription
            End Get
            Set(value As String)
                mPropertiesTracker.SetValue(mDescription, value)
            End Set
        End Property

        Public Property DefinitionKeyword As String Implements IDefinitionKeyword.Value, IVariable.DefinitionKeyword
            Get
                Return mDefinitionKeyword
            End Get
            Set(value As String)
                mPropertiesTracker.SetValue(mDefinitionKeyword, value)
            End Set
        End Property

        '=======================================================================
        ' IFields implementation
        '=======================================================================
        Default Public Property Field(fieldId As FieldIdEnum) As String Implements IFields.Item, IVariable.Field
            Get
                Return mFields(fieldId)
            End Get
            Set(value As String)
                ' A null or empty value removes the field instead of storing it. Setting a field
                ' to "" therefore drops it from Values and from GetAttributes.
                If Not value Is Nothing AndAlso value.Length > 0 Then
                    mFields(fieldId) = value
                Else
                    mFields.Remove(fieldId)
                End If
            End Set
        End Property

        Private ReadOnly Property IFields_Values As ICollection Implements IFields.Values
            Get
                Return mFields.Values
            End Get
        End Property

        '=======================================================================
        ' Public Interface inherited from ModifiedObjectBase
        '=======================================================================
        Public Overrides ReadOnly Property IsModified As Boolean Implements IVariable.IsModified
            Get
                ' False only when neither tracker reports a change.
                If Not mPropertiesTracker.HasModifiedValues AndAlso Not mAggregatesTracker.HasModifiedItems Then Return False
                Return True
            End Get
        End Property


        Protected Overrides ReadOnly Property PropertiesTracker As PropertiesTracker
            Get
                Return mPropertiesTracker
            End Get
        End Property

        Protected Overrides ReadOnly Property AggregatesTracker As AggregatesTracker
            Get
                Return mAggregatesTracker
            End Get
        End Property


        '=======================================================================
        ' Public Interface of Variable
        '=======================================================================
        Public Function GetXml() As String
            Dim writer As New StringWriter()
            Dim xmlWriter As New XmlTextWriter(writer)
            Dim attributes As AttributesCollection

            xmlWriter.Formatting = Formatting.Indented

            ' No XML declaration is written, only the variable element with its attributes. The
            ' result can therefore be embedded inside a larger document.
            xmlWriter.WriteStartElement("variable")

            attributes = GetAttributes()
            attributes.Write(xmlWriter)

            xmlWriter.WriteEndElement()

            Return writer.ToString
        End Function

        Public Sub SetXml(xmlString As String)
            SuspendModificationTracking()

            Clear()

            Dim reader As New ElementReader(xmlString)
            Dim attributes As AttributesCollection

            Try
                Do While reader.Read()
                    ' Only a top-level variable element is applied, matched case-insensitively
                    ' under Option Compare Text. A variable element nested inside another element
                    ' is skipped.
                    If reader.CurrentElement = "variable" AndAlso reader.ParentElement = String.Empty Then
                        attributes = reader.GetAttributes()
                        SetAttributes(attributes)
                    End If
                Loop

            Finally
                ' Runs even if reading fails, so tracking always resumes.
                reader.Dispose()
                ResumeModificationTracking()
            End Try
        End Sub

        Public Function GetAttributes() As AttributesCollection
            Dim attributes As New AttributesCollection()

            ' Name, description and definition-keyword go in first, and the field attributes are
            ' merged in after them.
            attributes.Set("name", mName, True)
            attributes.Set("description", mDescription, True)
            attributes.Set("definition-keyword", mDefinitionKeyword, True)
            attributes.Copy(mFields.GetAttributes(), False)

            Return attributes
        End Function

        Public Sub SetAttributes(attributes As AttributesCollection)
            ' Assigned straight to the fields, bypassing the properties tracker, so loading does
            ' not look like an edit.
            mName = attributes("name")
            mDescription = attributes("description")
            mDefinitionKeyword = attributes("definition-keyword")
            ' Field events are switched off while the fields load and switched back on afterwards.
            mFields.Events = False
            mFields.SetAttributes(attributes)
            mFields.Events = True
        End Sub

        Public Sub Clear()
            ' The name is not cleared. SetXml relies on SetAttributes to overwrite it.
            mDescription = Nothing
            mDefinitionKeyword = Nothing
            mFields.Clear()
        End Sub

    End Class
End Namespace
