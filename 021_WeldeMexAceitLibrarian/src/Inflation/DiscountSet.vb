' Represents a named set of discount tables that belongs to a library and is loaded on demand from
' its source. The inherited InflationSet drives loading and saving. This class supplies the XML
' element names, item creation, cloning and lookup, and the lazily created DiscountTableCollection
' that gets filled. Description, Table and Revision are attributes of the set; their getters load
' the source first and their setters go through the properties tracker. GetAttributes,
' SetAttributes and Clear handle those same three fields, and IsModified reports a change in
' either them or the items.
Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Workspace

Namespace Inflation

    <Guid("F185694F-5B1D-470F-AC2A-7D269B12FB5A"), _
    ComVisible(True)> _
    Public Class DiscountSet
        Inherits InflationSet
        Implements IDiscountSet
        Implements IDescription
        Implements IInflationTableName
        Implements IRevision


        ''' <summary>
        ''' Owning library, set only by the constructors.
        ''' </summary>
        Private mLibrary As Library
        Private mDiscountTables As DiscountTableCollection
        ''' <summary>
        ''' Taken from the library in the name and source constructor, or from the other set in
        ''' Copy.
        ''' </summary>
        Private mIsSystem As Boolean
        Private mDescription As String
        Private mTable As String
        Private mRevision As Date
        ''' <summary>
        ''' Records changes to the set's own fields and calls OnModified; IsModified and the
        ''' PropertiesTracker override both read it.
        ''' </summary>
        Private mPropertiesTracker As New Events.PropertiesTracker(Me, AddressOf OnModified)

        ''' <summary>A copy of discountSet, belonging to library.</summary>
        Public Sub New(ByVal discountSet As DiscountSet, ByVal library As Library)
            MyBase.New()
            ' Copy runs before mLibrary is assigned and takes IsSystem from discountSet, not from
            ' library. Reading the other set's properties makes that set load its source.
            Copy(discountSet)
            mLibrary = library
        End Sub

        ''' <summary>The set kept in source, in library (whose system flag it takes).</summary>
        Public Sub New(ByVal name As String, ByVal source As SourceBase, ByVal library As Library)
            MyBase.New(name, source)
            mLibrary = library
            ' With no library, mIsSystem keeps its default of False.
            If library IsNot Nothing Then mIsSystem = library.IsSystem
        End Sub


        Public ReadOnly Property Library() As Library Implements IDiscountSet.Library
            Get
                Return Me.mLibrary
            End Get
        End Property

        Public ReadOnly Property IsSystem() As Boolean Implements IDiscountSet.IsSystem
            Get
                Return Me.mIsSystem
            End Get
        End Property

        Public Overrides Property SigningKey() As Cryptography.ISigningKey
            Get
                Return MyBase.SigningKey
            End Get
            Set(ByVal value As Cryptography.ISigningKey)
                ' The base key is set first. The loop then copies it, or its absence, to tables that
                ' lack a key or carry one with a different Id. Reading DiscountTables loads the source, so
                ' setting a key forces a load.
                MyBase.SigningKey = value

                For Each item As DiscountTable In Me.DiscountTables
                    ' Keys are compared by Id, so a table whose key object differs but has the
                    ' same Id keeps its own key. If Id is a string, Option Compare Text makes this
                    ' comparison ignore case.
                    If item.SigningKey Is Nothing OrElse Me.SigningKey Is Nothing OrElse item.SigningKey.Id <> Me.SigningKey.Id Then
                        item.SigningKey = Me.SigningKey
                    End If
                Next

            End Set
        End Property

        Public Overloads Overrides Property Name() As String Implements IDiscountSet.Name
            Get
                Return MyBase.Name
            End Get
            Set(ByVal value As String)
                MyBase.Name = value
            End Set
        End Property

        Public Overloads Property Description() As String Implements IDiscountSet.Description, IDescription.Value
            Get
                ' Loads the source before reading so the field reflects stored data; the Table and
                ' Revision getters do the same.
                Me.LoadSource()
                Return Me.mDescription
            End Get
            Set(ByVal value As String)
                ' Setting does not load the source; the tracker records the change and raises
                ' OnModified.
                Me.mPropertiesTracker.SetValue(Me.mDescription, value)
            End Set
        End Property

        Public Overloads Property Table() As String Implements IDiscountSet.Table, IInflationTableName.Value
            Get
                Me.LoadSource()
                Return Me.mTable
            End Get
            Set(ByVal value As String)
                Me.mPropertiesTracker.SetValue(Me.mTable, value)
            End Set
        End Property

        Public Overloads Property Revision() As Date Implements IDiscountSet.Revision, IRevision.Value
            Get
                Me.LoadSource()
                Return Me.mRevision
            End Get
            Set(ByVal value As Date)
                Me.mPropertiesTracker.SetValue(Me.mRevision, value)
            End Set
        End Property

        Public ReadOnly Property DiscountTables() As DiscountTableCollection Implements IDiscountSet.DiscountTables
            Get
                ' Calls LoadSource with explicit arguments, unlike the attribute getters. The
                ' returned collection stays Nothing until GetItemCollection has run.
                Me.LoadSource(False, True)
                Return Me.mDiscountTables
            End Get
        End Property

        Public Overloads Overrides ReadOnly Property IsModified() As Boolean
            Get
                ' A change in either tracker is enough; otherwise the getter falls through and
                ' returns False.
                If Me.AggregatesTracker.HasModifiedItems OrElse Me.mPropertiesTracker.HasModifiedValues Then
                    Return True
                End If
            End Get
        End Property

        Protected Overrides ReadOnly Property PropertiesTracker() As Events.PropertiesTracker
            Get
                Return Me.mPropertiesTracker
            End Get
        End Property

        Protected Overrides ReadOnly Property XmlRootElementName() As String
            Get
                Return "discount-tables"
            End Get
        End Property

        Protected Overrides ReadOnly Property XmlItemElementName() As String
            Get
                Return "discount-table"
            End Get
        End Property


        ''' <summary>
        ''' Takes the base state first, then copies this class's fields only when the source is a
        ''' DiscountSet; any other InflationSet leaves them unchanged.
        ''' </summary>
        Public Overrides Sub Copy(ByVal inflationSet As InflationSet)
            MyBase.Copy(inflationSet)

            If TypeOf inflationSet Is DiscountSet Then
                Dim otherSet As DiscountSet = DirectCast(inflationSet, DiscountSet)
                Me.mIsSystem = otherSet.IsSystem
                Me.mDescription = otherSet.Description
                Me.mTable = otherSet.Table
                Me.mRevision = otherSet.Revision
            End If
        End Sub

        Public Overrides Sub Commit()
            MyBase.Commit()
        End Sub

        ''' <summary>
        ''' Adds the set's own fields to the base attributes under the keys that SetAttributes reads
        ''' back.
        ''' </summary>
        Protected Overrides Function GetAttributes() As AttributesCollection
            Dim attributes As AttributesCollection = MyBase.GetAttributes()
            attributes.Set("description", Me.mDescription, True)
            attributes.Set("table", Me.mTable, True)
            attributes.Set("revision", Me.mRevision, True)
            Return attributes
        End Function

        Protected Overrides Sub SetAttributes(ByVal attributes As AttributesCollection)
            MyBase.SetAttributes(attributes)
            Me.mDescription = attributes("description")
            Me.mTable = attributes("table")
            ' A missing revision becomes Date.MinValue, the same value Clear uses.
            Me.mRevision = attributes("revision", Date.MinValue)
        End Sub

        Protected Overrides Sub Clear()
            MyBase.Clear()
            Me.mDescription = Nothing
            Me.mTable = Nothing
            Me.mRevision = Date.MinValue
        End Sub

        Protected Overrides Function ItemFactory(ByVal xmlString As String) As InflationData
            ' The new table gets mDiscountTables as its collection, so GetItemCollection must
            ' already have created it, or the table receives Nothing.
            Return New DiscountTable(Me.mDiscountTables, xmlString)
        End Function

        Protected Overrides Function ItemClone(ByVal data As InflationData) As InflationData
            If TypeOf data Is DiscountTable Then
                ' The clone gets Nothing as its collection and so is detached from any set; data
                ' of another type yields Nothing.
                Return New DiscountTable(Nothing, DirectCast(data, DiscountTable))
            End If
        End Function

        Protected Overrides Sub AddItem(ByVal data As InflationData)
            If TypeOf data Is DiscountTable Then
                ' Other item types are ignored, and mDiscountTables must already exist when this
                ' runs.
                Me.mDiscountTables.Add(DirectCast(data, DiscountTable))
            End If
        End Sub

        Protected Overrides Function FindItem(ByVal items As System.Collections.ICollection, ByVal data As InflationData) As InflationData
            If TypeOf data Is DiscountTable Then
                Dim item As DiscountTable = DirectCast(data, DiscountTable)
                ' Tables are matched on EffectiveYear alone, so two tables with the same year
                ' count as one.
                Return DiscountTable.Find(items, item.EffectiveYear)
            End If
        End Function

        Protected Overrides Function GetItemCollection() As ICollection
            If Me.mDiscountTables Is Nothing Then
                ' Created once with this set as owner; later calls return the same instance.
                Me.mDiscountTables = New DiscountTableCollection(Me)
            End If
            Return Me.mDiscountTables
        End Function

        Protected Overrides Sub ClearItems()
            If Me.mDiscountTables IsNot Nothing Then
                ' Empties the collection but keeps the instance, so earlier references to it see
                ' it emptied.
                Me.mDiscountTables.Clear()
            End If
        End Sub

    End Class

End Namespace
