' Models a named set of appropriations kept in a library and loaded on demand from a source.
' AppropriationSetBase connects InflationSet's loading and saving to an AppropriationCollection.
' It names the XML elements, creates, clones, adds and finds Appropriation items, and creates the
' collection lazily. AppropriationSet adds the owning library, a system flag, description, table
' name, fiscal-year settings and revision; its getters load the source first and its setters go
' through a properties tracker. Move transfers a set between libraries and refuses to place it in
' a system library unless it came from one.
Option Compare Text

Imports System.Runtime.InteropServices
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Xml
Imports WeldeMex.Aceit.Workspace

Namespace Inflation

    <Guid("1BEA0DF6-2145-409D-8C97-04765B74D3A3"), _
    ComVisible(True)> _
    Public Class AppropriationSet
        Inherits AppropriationSetBase
        Implements IAppropriationSet
        Implements IDescription
        Implements IInflationTableName
        Implements IRevision


        ''' <summary>
        ''' Owning library, changed only by the copy and source constructors and by Move.
        ''' </summary>
        Private mLibrary As Library
        Private mIsSystem As Boolean
        Private mDescription As String
        Private mTable As String
        Private mIsFiscal As Boolean
        ''' <summary>
        ''' Only used when mIsFiscal is True. It is saved and read within 1 to 12, while Clear sets
        ''' it to 0.
        ''' </summary>
        Private mStartMonth As Short
        Private mRevision As Date
        Private mPropertiesTracker As New Events.PropertiesTracker(Me, AddressOf OnModified)

        ''' <summary>
        ''' No name, source or library; mIsSystem stays False.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>A new, empty set of a system or user library.</summary>
        Public Sub New(ByVal isSystem As Boolean)
            MyBase.New()
            mIsSystem = isSystem
        End Sub

        ''' <summary>A copy of appropriationSet, belonging to library.</summary>
        Public Sub New(ByVal appropriationSet As AppropriationSet, ByVal library As Library)
            MyBase.New()
            ' Copy runs before the library is set and takes IsSystem from appropriationSet, so the
            ' library's flag is not applied. Reading the other set's properties loads that set's
            ' source.
            Copy(appropriationSet)
            mLibrary = library
        End Sub

        ''' <summary>The set kept in source, in library (whose system flag it takes).</summary>
        Public Sub New(ByVal name As String, ByVal source As SourceBase, ByVal library As Library)
            MyBase.New(name, source)
            mLibrary = library
            ' With no library, mIsSystem stays False.
            If library IsNot Nothing Then mIsSystem = library.IsSystem
        End Sub


        Public ReadOnly Property Library() As Library Implements IAppropriationSet.Library
            Get
                Return Me.mLibrary
            End Get
        End Property

        Public ReadOnly Property IsSystem() As Boolean Implements IAppropriationSet.IsSystem
            Get
                Return Me.mIsSystem
            End Get
        End Property

        Public Overrides Property SigningKey() As Cryptography.ISigningKey
            Get
                Return MyBase.SigningKey
            End Get
            Set(ByVal value As Cryptography.ISigningKey)
                MyBase.SigningKey = value

                ' The base key is set first. It is then given to every appropriation that lacks a
                ' key or has one with a different Id, and to every appropriation when the new key
                ' is Nothing. Reading Appropriations loads the source, so setting a key forces a
                ' load.
                For Each item As Appropriation In Appropriations
                    If item.SigningKey Is Nothing OrElse SigningKey Is Nothing OrElse item.SigningKey.Id <> SigningKey.Id Then
                        item.SigningKey = SigningKey
                    End If
                Next
            End Set
        End Property

        Public Overloads Overrides Property Name() As String Implements IAppropriationSet.Name
            Get
                Return MyBase.Name
            End Get
            Set(ByVal value As String)
                MyBase.Name = value
            End Set
        End Property

        Public Overloads Property Source() As SourceBase Implements IAppropriationSet.Source
            Get
                Return MyBase.Source
            End Get
            Set(ByVal value As SourceBase)
                MyBase.Source = value
            End Set
        End Property

        Public Overloads Property Description() As String Implements IAppropriationSet.Description, IDescription.Value
            Get
                Me.LoadSource()
                Return Me.mDescription
            End Get
            Set(ByVal value As String)
                Me.mPropertiesTracker.SetValue(Me.mDescription, value)
            End Set
        End Property

        Public Overloads Property Table() As String Implements IAppropriationSet.Table, IInflationTableName.Value
            Get
                Me.LoadSource()
                Return Me.mTable
            End Get
            Set(ByVal value As String)
                Me.mPropertiesTracker.SetValue(Me.mTable, value)
            End Set
        End Property

        Public Property IsFiscal() As Boolean Implements IAppropriationSet.IsFiscal
            Get
                ' Like the other attribute getters, this loads the source before reading.
                Me.LoadSource()
                Return Me.mIsFiscal
            End Get
            Set(ByVal value As Boolean)
                Me.mPropertiesTracker.SetValue(Me.mIsFiscal, value)
            End Set
        End Property

        Public Property StartMonth() As Short Implements IAppropriationSet.StartMonth
            Get
                Me.LoadSource()
                Return Me.mStartMonth
            End Get
            Set(ByVal value As Short)
                ' There is no range check here; only the save and load paths hold the value to 1
                ' to 12.
                Me.mPropertiesTracker.SetValue(Me.mStartMonth, value)
            End Set
        End Property

        Public Overloads Property Revision() As Date Implements IAppropriationSet.Revision, IRevision.Value
            Get
                Me.LoadSource()
                Return Me.mRevision
            End Get
            Set(ByVal value As Date)
                Me.mPropertiesTracker.SetValue(Me.mRevision, value)
            End Set
        End Property

        Public Overloads Overrides ReadOnly Property Appropriations() As AppropriationCollection
            Get
                Return MyBase.Appropriations
            End Get
        End Property

        Public Overloads Overrides ReadOnly Property IsModified() As Boolean
            Get
                ' Combines the base state with this set's own field changes; with neither, the
                ' getter falls through and returns False.
                If MyBase.IsModified OrElse Me.mPropertiesTracker.HasModifiedValues Then
                    Return True
                End If
            End Get
        End Property

        Protected Overrides ReadOnly Property PropertiesTracker() As Events.PropertiesTracker
            Get
                Return Me.mPropertiesTracker
            End Get
        End Property


        ''' <summary>
        ''' Removes the set from its current inflation library, then adds it to library. A
        ''' non-system target always accepts it and clears mIsSystem. A system target accepts it
        ''' only when the old library was a system library, and mIsSystem is then kept. For example,
        ''' a move from system to user succeeds and the set becomes a user set, while a move from
        ''' user to system, or from no library to system, throws InvalidOperationException.
        ''' </summary>
        Public Sub Move(ByVal library As Library)
            ' UseDefault remains when the current library is not an InflationLibrary, and a system
            ' target treats that as not allowed.
            Dim deletingMode As TriState = TriState.UseDefault
            If TypeOf Me.mLibrary Is InflationLibrary Then
                With DirectCast(Me.mLibrary, InflationLibrary)
                    ' Removal happens before the target is checked. When the move is refused, the
                    ' set is already out of its old library while mLibrary still points there.
                    .InflationSets.Remove(Me)
                    deletingMode = Util.Convert.ToTriState(.IsSystem)
                End With
            End If

            If TypeOf library Is InflationLibrary Then
                With DirectCast(library, InflationLibrary)
                    If Not .IsSystem Then
                        Me.mIsSystem = False
                        .InflationSets.Add(Me)

                    ElseIf .IsSystem AndAlso deletingMode = TriState.True Then
                        .InflationSets.Add(Me)

                    Else
                        Throw New InvalidOperationException("Appropriations cannot be moved to system libraries from non-system libraries")
                    End If
                End With
            End If

            ' Reached only when nothing was thrown. A target that is not an InflationLibrary,
            ' including Nothing, is assigned without being added to any list.
            Me.mLibrary = library
        End Sub

        ''' <summary>
        ''' Takes the base state first, then copies this class's fields only when the source is an
        ''' AppropriationSet; reading them loads that set's source.
        ''' </summary>
        Public Overrides Sub Copy(ByVal inflationSet As InflationSet)
            MyBase.Copy(inflationSet)

            If TypeOf inflationSet Is AppropriationSet Then
                Dim otherSet As AppropriationSet = DirectCast(inflationSet, AppropriationSet)
                Me.mIsSystem = otherSet.IsSystem
                Me.mDescription = otherSet.Description
                Me.mTable = otherSet.Table
                Me.mIsFiscal = otherSet.IsFiscal
                Me.mStartMonth = otherSet.StartMonth
                Me.mRevision = otherSet.Revision
            End If
        End Sub

        Public Overrides Sub Commit()
            MyBase.Commit()
        End Sub


        Protected Overrides Function GetAttributes() As AttributesCollection
            Dim attributes As AttributesCollection = MyBase.GetAttributes()
            attributes.Set("description", Me.mDescription, True)
            attributes.Set("table", Me.mTable, True)
            ' Fiscal fields are written only for fiscal sets, so a non-fiscal set saves neither
            ' is-fiscal nor start-month.
            If Me.mIsFiscal Then
                attributes.Set("is-fiscal", Me.mIsFiscal, True, False)
                attributes.Set("start-month", Me.mStartMonth, False, CShort(1), CShort(12))
            End If
            attributes.Set("revision", Me.mRevision, True)
            Return attributes
        End Function

        Protected Overrides Sub SetAttributes(ByVal attributes As AttributesCollection)
            MyBase.SetAttributes(attributes)
            Me.mDescription = attributes("description")
            Me.mTable = attributes("table")
            Me.mRevision = attributes("revision", Date.MinValue)
            Me.mIsFiscal = attributes("is-fiscal", False)
            If Me.mIsFiscal Then
                ' Read only for fiscal sets, defaulting to 1 within 1 to 12. For a non-fiscal set,
                ' mStartMonth keeps whatever value it already had.
                Me.mStartMonth = attributes("start-month", CShort(1), CShort(1), CShort(12))
            End If
        End Sub

        Protected Overrides Sub Clear()
            MyBase.Clear()
            Me.mDescription = Nothing
            Me.mTable = Nothing
            Me.mIsFiscal = False
            ' 0 is outside the 1 to 12 range used when saving and loading.
            Me.mStartMonth = 0
            Me.mRevision = Date.MinValue
        End Sub

    End Class


    Public Class AppropriationSetBase
        Inherits InflationSet


        ''' <summary>
        ''' Created lazily by GetItemCollection with this set as owner, and Nothing until then.
        ''' </summary>
        Private mAppropriations As AppropriationCollection


        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal appropriationSetBase As AppropriationSetBase)
            MyBase.New(appropriationSetBase)
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Public Sub New(ByVal name As String, ByVal source As SourceBase)
            MyBase.New(name, source)
        End Sub

        Public Sub New(ByVal source As SourceBase)
            MyBase.New(source)
        End Sub


        Public Overridable ReadOnly Property Appropriations() As AppropriationCollection
            Get
                ' Loads the source with explicit arguments before returning the collection, which
                ' stays Nothing until GetItemCollection has run.
                Me.LoadSource(False, True)
                Return Me.mAppropriations
            End Get
        End Property

        Protected Overrides ReadOnly Property XmlRootElementName() As String
            Get
                Return "appropriations"
            End Get
        End Property

        Protected Overrides ReadOnly Property XmlItemElementName() As String
            Get
                Return "appropriation"
            End Get
        End Property

        Protected Overrides Function ItemFactory(ByVal xmlString As String) As InflationData
            ' The new item gets mAppropriations as its collection, so GetItemCollection must
            ' already have created it.
            Return New Appropriation(Me.mAppropriations, xmlString)
        End Function

        Protected Overrides Function ItemClone(ByVal data As InflationData) As InflationData
            If TypeOf data Is Appropriation Then
                ' The clone gets Nothing as its collection, which gives a detached copy; other
                ' data types yield Nothing.
                Return New Appropriation(Nothing, DirectCast(data, Appropriation))
            End If
        End Function

        Protected Overrides Sub AddItem(ByVal data As InflationData)
            If TypeOf data Is Appropriation Then
                ' Other item types are ignored, and mAppropriations must already exist.
                Me.mAppropriations.Add(DirectCast(data, Appropriation))
            End If
        End Sub

        Protected Overrides Function FindItem(ByVal items As ICollection, ByVal data As InflationData) As InflationData
            If TypeOf data Is Appropriation Then
                Dim item As Appropriation = DirectCast(data, Appropriation)
                ' An appropriation is identified by Name, Term and Code together.
                Return Appropriation.Find(items, item.Name, item.Term, item.Code)
            End If
        End Function

        Protected Overrides Function GetItemCollection() As ICollection
            If Me.mAppropriations Is Nothing Then
                ' Created once; later calls return the same instance.
                Me.mAppropriations = New AppropriationCollection(Me)
            End If
            Return Me.mAppropriations
        End Function

        Protected Overrides Sub ClearItems()
            If Me.mAppropriations IsNot Nothing Then
                ' Empties the existing collection rather than replacing it, so earlier references
                ' see it emptied.
                Me.mAppropriations.Clear()
            End If
        End Sub

    End Class

End Namespace
