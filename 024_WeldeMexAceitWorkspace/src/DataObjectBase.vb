Imports WeldeMex.Aceit.Util.Broadcasting

''' <summary>
''' Data kept in a source (a file, folder or archive): loaded from it on first use, shallow
''' (attributes) or deep (all data), written back into it by UpdateSource and saved by Commit. When
''' it listens to its source, a change made to the source by anyone else makes the next use reload.
''' </summary>
Public MustInherit Class DataObjectBase
    Inherits WeldeMex.Aceit.Util.Events.ModifiedObjectBase
    Implements IBroadcastListener

    Private Enum LoadEnum
        None
        Shallow
        Deep
    End Enum

    Private mSource As SourceBase
    Private mListens As Boolean
    Private mLoaded As LoadEnum

    Public Sub New()
    End Sub

    Public Sub New(ByVal source As SourceBase)
        Me.New(source, True)
    End Sub

    Public Sub New(ByVal source As SourceBase, ByVal listenForSourceModifications As Boolean)
        mListens = listenForSourceModifications
        Me.Source = source
    End Sub

    ''' <summary>Setting another source drops what was loaded from the old one.</summary>
    Public Overridable Property Source() As SourceBase
        Get
            Return mSource
        End Get
        Set(ByVal value As SourceBase)
            If value Is mSource Then Return
            If mSource IsNot Nothing AndAlso mListens Then mSource.RemoveListener(Me, BroadcastTypeFlags.SourceModified)
            mSource = value
            mLoaded = LoadEnum.None
            If mSource IsNot Nothing AndAlso mListens Then mSource.AddListener(Me, BroadcastTypeFlags.SourceModified)
        End Set
    End Property

    ''' <summary>True once all data has been loaded from the source.</summary>
    Protected ReadOnly Property HasLoadedSource() As Boolean
        Get
            Return mLoaded = LoadEnum.Deep
        End Get
    End Property

    ''' <summary>
    ''' Loads from the source what is not loaded yet: the attributes, or with deep all data. With
    ''' reloading, loads again what was loaded.
    ''' </summary>
    Public Overridable Sub LoadSource(ByVal reloading As Boolean, ByVal deep As Boolean)
        If mSource Is Nothing Then Return
        If reloading Then mLoaded = LoadEnum.None
        Dim wanted As LoadEnum = If(deep, LoadEnum.Deep, LoadEnum.Shallow)
        If mLoaded < wanted Then
            OnLoadingSource(reloading, deep)
            mLoaded = wanted
        End If
    End Sub

    ''' <summary>Loads all data from the source, if not loaded yet.</summary>
    Public Sub LoadSource()
        LoadSource(False, True)
    End Sub

    ''' <summary>Writes the data into the source, which keeps it until it is committed.</summary>
    Public Overridable Sub UpdateSource()
        OnUpdatingSource()
    End Sub

    ''' <summary>Writes the data into the source and saves the source.</summary>
    Public Overridable Sub Commit()
        If mSource Is Nothing Then Return
        UpdateSource()
        mSource.Commit(False)
    End Sub

    ''' <summary>Reads from the source; True when the load was fully handled here.</summary>
    Protected Overridable Function OnLoadingSource(ByVal reloading As Boolean, ByVal deep As Boolean) As Boolean
        Return False
    End Function

    ''' <summary>Writes the data into the source.</summary>
    Protected Overridable Sub OnUpdatingSource()
    End Sub

    ''' <summary>The source was changed at timestamp: what was loaded from it is loaded again.</summary>
    Protected Overridable Sub HandleModifiedSource(ByVal timestamp As Date)
        If mLoaded <> LoadEnum.None Then LoadSource(True, mLoaded = LoadEnum.Deep)
    End Sub

    Private Sub OnBroadcastReceived(ByVal sender As Object, ByVal e As BroadcastArgs) Implements IBroadcastListener.OnBroadcastReceived
        ' A change to the source is taken in, unless this object holds changes of its own that
        ' are not written yet. (Its own writes come back here too, and reloading them reads what
        ' it wrote.)
        If e IsNot Nothing AndAlso e.Type = BroadcastTypeFlags.SourceModified AndAlso Not Me.IsModified Then
            HandleModifiedSource(e.Timestamp)
        End If
    End Sub

End Class
