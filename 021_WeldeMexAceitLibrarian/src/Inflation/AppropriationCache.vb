Option Compare Text

Imports System.Runtime.InteropServices

Namespace Inflation

#Region "Appropriation Cache"

  ''' --------------------------------------------------------------------
  ''' <summary>
  ''' Defines the commonly used subset of appropriations.
  ''' </summary>
  ''' 
  <Guid("EC31D935-BAEF-468D-80CF-5AA12ADC7D21")>
  <ComVisible(True)>
  Public Class AppropriationCache
    Inherits AppropriationSetBase
    Implements IAppropriationCache

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Creates a new appropriation cache.
    ''' </summary>
    ''' 
    Public Sub New()
    End Sub

    Public Sub New(ByVal name As String)
      MyBase.New(name)

    End Sub

    Public Sub New(ByVal name As String, ByVal source As Workspace.SourceBase)
      MyBase.New(name, source)

    End Sub

    Public Sub New(ByVal source As Workspace.SourceBase)
      MyBase.New(source)

    End Sub


    Public Overrides Property Name() As String
      Get
        Return MyBase.Name
      End Get
      Set(ByVal value As String)
        MyBase.Name = value
      End Set
    End Property

    Public Overrides Property Source() As Workspace.SourceBase
      Get
        Return MyBase.Source
      End Get
      Set(ByVal value As Workspace.SourceBase)
        MyBase.Source = value
      End Set
    End Property

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Gets the currently active inflation tables outside of the cache.
    ''' </summary>
    ''' <remarks>
    ''' When an Appropriation is added to the cache, it may exist in several
    ''' <see cref="IInflationTable">InflationTables</see> that are not part of the
    ''' cache. This property controls how searches by code and term are handled.
    ''' </remarks>
    ''' 
    Public ReadOnly Property ActiveTables() As InflationTableCollection
      Get
        ' The same collection instance is returned every time and there is no setter, so callers
        ' add or remove active tables on it in place. Every search that includes active tables
        ' reads its current contents.
        Return mActiveTables
      End Get
    End Property

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Gets the appropriations in the cache.
    ''' </summary>
    ''' 
    Public Overloads ReadOnly Property Appropriations(ByVal includeActiveTables As Boolean) As AppropriationCollection
      Get
        ' When including appropriations from active tables - Build a new
        ' collection of all appropirations in the cache and all appropriations
        ' in active tables.
        If (includeActiveTables = False) Then
          ' Without active tables, the base set's own collection is returned rather than a merged
          ' one.
          Return MyBase.Appropriations
        End If

        ' The merge starts from the cached items, so a code held by the cache always keeps its
        ' cached definition over any active-table copy.
        Dim mergedAppropriations As New AppropriationCollection(Me, MyBase.Data)

        For Each table As InflationTable In mActiveTables
          For Each sourceAppropriation As Appropriation In table.Appropriations
            ' Duplicates are detected by code only. The first active table in collection order
            ' that holds a code supplies it, and later tables with the same code are skipped.
            If (mergedAppropriations.Find(sourceAppropriation.Code) Is Nothing) Then
              mergedAppropriations.Add(sourceAppropriation)
            End If
          Next sourceAppropriation
        Next table

        Return mergedAppropriations
      End Get
    End Property

    Public Overrides ReadOnly Property IsModified() As Boolean
      Get
        Return MyBase.IsModified
      End Get
    End Property

    Public Overrides Sub SetXml(ByVal xmlString As String)
      MyBase.SetXml(xmlString)
    End Sub

    Public Overrides Function GetUnsignedXml() As String
      Return MyBase.GetUnsignedXml
    End Function

    Public Overrides Sub LoadSource(ByVal reload As Boolean, ByVal deep As Boolean)
      MyBase.LoadSource(reload, deep)
    End Sub

    Public Overrides Sub UpdateSource()
      MyBase.UpdateSource()
    End Sub

    Public Overrides Sub Commit()
      MyBase.Commit()
    End Sub

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Finds an appropriation defined by its code.
    ''' </summary>
    ''' <param name="code">The unique code of an appropriation</param>
    ''' <returns>
    ''' The <see cref="Appropriation" /> defined by the specified code.
    ''' </returns>
    ''' <remarks>
    ''' If only the code values for the appropriations in the cache are known,
    ''' use the <see cref="FindAppropriation(code)">Find</see> method of the
    ''' <see cref="AppropriationCache"/> to find the appropriation. This will
    ''' provide a more complete definition of the Appropriation and increase the
    ''' chance of refreshing the value of recently changed annual rates.
    ''' </remarks>
    ''' --------------------------------------------------------------------
    Public Function FindAppropriation(ByVal code As Integer) As Appropriation Implements IAppropriationCache.FindAppropriation
      ' Searches the cache only. Active tables are never consulted by this overload.
      Return FindAppropriationByCode(code, False, Nothing)
    End Function

    Public Function FindAppropriation(ByVal code As Integer, ByVal includeActiveTables As Boolean) As Appropriation Implements IAppropriationCache.FindAppropriation
      Return FindAppropriationByCode(code, includeActiveTables, Nothing)
    End Function

    Public Function FindAppropriationByCode(ByVal code As Integer, ByVal includeActiveTables As Boolean, ByRef foundInCache As Boolean) As Appropriation Implements IAppropriationCache.FindAppropriationByCode
      ' The cache is always searched first, so a cached definition shadows any newer one in an
      ' active table until Refresh replaces it.
      Dim foundAppropriation As Appropriation = Appropriation.Find(MyBase.Data, code)

      If (foundAppropriation IsNot Nothing) Then
        ' foundInCache is only ever set to True, never reset to False. Callers must pass a
        ' variable that starts out False, as the Inflate methods do, or a stale True survives a
        ' miss.
        foundInCache = True
        Return foundAppropriation
      End If

      If (includeActiveTables) Then
        For Each activeTable As InflationTable In mActiveTables
          ' Tables are tried in collection order and the first hit is returned. A hit here is not
          ' added to the cache and leaves foundInCache unchanged.
          foundAppropriation = Appropriation.Find(activeTable.Appropriations, code)
          If (foundAppropriation IsNot Nothing) Then
            Return foundAppropriation
          End If
        Next activeTable
      End If

      ' NOTE: Returns <nothing> if not found.
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Finds an appropriation defined by its text term.
    ''' </summary>
    ''' <param name="term">The unique term for an appropriation.</param>
    ''' <returns>
    ''' The <see cref="Appropriation" /> defined by the specified term.
    ''' </returns>
    ''' <remarks>
    ''' If only the code values for the appropropriations in the cache are known,
    ''' use the <see cref="FindAppropriation(code)">Find</see> method of the
    ''' <see cref="AppropriationCache"/> to find the appropriation. This will
    ''' provide a more complete definition of the Appropriation and increase the
    ''' chance of refreshing the value of recently changed annual rates.
    ''' </remarks>
    ''' --------------------------------------------------------------------
    Public Function FindAppropriation(ByVal term As String) As Appropriation Implements IAppropriationCache.FindAppropriation
      Return FindAppropriationByTerm(term, False, Nothing)
    End Function

    Public Function FindAppropriation(ByVal term As String, ByVal includeActiveTables As Boolean) As Appropriation Implements IAppropriationCache.FindAppropriation
      Return FindAppropriationByTerm(term, includeActiveTables, Nothing)
    End Function

    Public Function FindAppropriationByTerm(ByVal term As String, ByVal includeActiveTables As Boolean, ByRef foundInCache As Boolean) As Appropriation Implements IAppropriationCache.FindAppropriationByTerm
      ' Same search order and foundInCache rule as the code lookup: the cache first, then active
      ' tables only when asked.
      Dim foundAppropriation As Appropriation = Appropriation.Find(MyBase.Data, term)

      If (foundAppropriation IsNot Nothing) Then
        foundInCache = True
        Return foundAppropriation
      End If

      If (includeActiveTables) Then
        For Each activeTable As InflationTable In mActiveTables
          foundAppropriation = Appropriation.Find(activeTable.Appropriations, term)
          If (foundAppropriation IsNot Nothing) Then
            Return foundAppropriation
          End If
        Next activeTable
      End If

      ' NOTE: Returns <nothing> if not found.
    End Function

    Public Function FindAppropriation(ByVal id As String, ByRef type As AppropriationTypeEnum) As Appropriation Implements IAppropriationCache.FindAppropriation
      Return FindAppropriation(id, type, False, Nothing)
    End Function

    Public Function FindAppropriation(ByVal id As String, ByRef type As AppropriationTypeEnum, ByVal includeActiveTables As Boolean) As Appropriation Implements IAppropriationCache.FindAppropriation
      Return FindAppropriation(id, type, includeActiveTables, Nothing)
    End Function

    Public Function FindAppropriation(ByVal id As String, ByRef type As AppropriationTypeEnum, ByVal includeActiveTables As Boolean, ByRef foundInCache As Boolean) As Appropriation Implements IAppropriationCache.FindAppropriation
      ' The type argument is passed through to the lookup as given. The search order and the
      ' foundInCache rule match the code lookup.
      Dim foundAppropriation As Appropriation = Appropriation.Find(MyBase.Data, id, type)

      If (foundAppropriation IsNot Nothing) Then
        foundInCache = True
        Return foundAppropriation
      End If

      If (includeActiveTables) Then
        For Each activeTable As InflationTable In mActiveTables
          foundAppropriation = Appropriation.Find(activeTable.Appropriations, id, type)
          If (foundAppropriation IsNot Nothing) Then
            Return foundAppropriation
          End If
        Next activeTable
      End If

      ' NOTE: Returns <nothing> if not found.
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Determines if a code has been assigned to an Appropriation in this
    ''' Appropriations Cache.
    ''' </summary>
    ''' <param name="code">The code to search for.</param>
    ''' <returns>
    ''' <c>True</c> if an Appropriation with the requested code exists,
    ''' <c>False</c> if the code is not assigned to any Appropriation.
    ''' </returns>
    ''' <remarks>
    ''' If an Appropriation is assigned the requested code but exists in other
    ''' Active Inflation Tables, <c>True</c> is still returned. If you need a
    ''' definitive value, use the overloaded form of this method that accepts an
    ''' <see cref="QualifiedAppropriation"/>.
    ''' </remarks>
    ''' --------------------------------------------------------------------
    Public Function HasAppropriationCode(ByVal code As Integer) As Boolean Implements IAppropriationCache.HasAppropriationCode
      ' Only the cache is checked, so an appropriation that exists only in an active table gives
      ' False.
      Return Not FindAppropriationByCode(code, False, Nothing) Is Nothing
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Determines if a term has been assigned to an Appropriation in this
    ''' Appropriations Cache.
    ''' </summary>
    ''' <param name="term">The term to search for.</param>
    ''' <returns>
    ''' <c>True</c> if an Appropriation with the requested term exists in the,
    ''' <c>False</c> if the term is not assigned to any Appropriation.
    ''' </returns>
    ''' <remarks>
    ''' If an Appropriation is assigned the requested term but exists in other
    ''' Active Inflation Tables, <c>True</c> is still returned. If you need a
    ''' definitive value, use the overloaded form of this method that accepts an
    ''' <see cref="QualifiedAppropriation"/>.
    ''' </remarks>
    ''' --------------------------------------------------------------------
    Public Function HasAppropriationTerm(ByVal term As String) As Boolean Implements IAppropriationCache.HasAppropriationTerm
      ' Cache only, like HasAppropriationCode. Active tables are not searched.
      Return Not FindAppropriationByTerm(term, False, Nothing) Is Nothing
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Determines if an Appropriation has been assigned the specified ID.
    ''' </summary>
    ''' <param name="id">The id value to search for.</param>
    ''' <param name="type">The type of id being searched.</param>
    ''' <returns>
    ''' <c>True</c> if an Appropriation with the requested ID exists in the, 
    ''' <c>False</c> if the ID is not assigned to any Appropriation.
    ''' </returns>
    ''' <remarks>
    ''' If an Appropriation is assigned the requested ID but exists in other
    ''' Active Inflation Tables, <c>True</c> is still returned. If you need a
    ''' definitive value, use the overloaded form of this method that accepts an
    ''' <see cref="QualifiedAppropriation"/>.
    ''' </remarks>
    ''' --------------------------------------------------------------------
    Public Function HasAppropriation(ByVal id As String, ByRef type As AppropriationTypeEnum) As Boolean Implements IAppropriationCache.HasAppropriation
      ' Cache only. Active tables are not searched.
      Return Not FindAppropriation(id, type, False, Nothing) Is Nothing
    End Function

    Public Function InflateByCode(ByVal code As Integer, ByVal value As Double, ByVal fromYear As Short, ByVal toYear As Short, ByVal method As InflationMethodEnum) As Double Implements IAppropriationCache.InflateByCode
      ' 09-01-09 Wait to add appropriation to cache until inflation is calculated
      ' (see below for more info)
      Dim fromCache As Boolean
      ' Active tables are included, so a code the cache lacks can still be inflated. fromCache
      ' starts False and becomes True only on a cache hit.
      Dim foundAppropriation As Appropriation = FindAppropriationByCode(code, True, fromCache)
      'End of 09-01-09

      If (foundAppropriation Is Nothing) Then
        Throw New AppropriationNotFoundException(String.Format("Appropriation code '{0}' not found", code.ToString()))
      End If

      ' 09-01-09 The appropriation is added to the cache only after the call to "Inflate"
      ' below has successfully calculated the inflated value.
      Dim inflatedValue As Double = foundAppropriation.Inflate(value, fromYear, toYear, method)
      If (fromCache = False) Then
        ' Copying a table hit into the cache means the next lookup of this code is answered from
        ' the cache. Refresh can later replace it once its table's revision moves on.
        MyBase.AddItem(foundAppropriation)
      End If
      ' End of 09-01-09

      Return inflatedValue
    End Function

    Public Function InflateByTerm(ByVal term As String, ByVal value As Double, ByVal fromYear As Short, ByVal toYear As Short, ByVal method As InflationMethodEnum) As Double Implements IAppropriationCache.InflateByTerm
      ' An empty or missing term is rejected before any lookup, so the not-found message never
      ' shows a blank term.
      If (term Is Nothing OrElse term.Length = 0) Then
        Throw New ArgumentException("Term must be specified", "term")
      End If

      ' 09-01-09 Wait to add appropriation to cache until inflation is calculated
      ' (see below for more info)
      Dim fromCache As Boolean
      Dim foundAppropriation As Appropriation = FindAppropriationByTerm(term, True, fromCache)
      'End of 09-01-09

      If (foundAppropriation Is Nothing) Then
        Throw New AppropriationNotFoundException(String.Format("Appropriation term '{0}' not found", term))
      End If

      ' 09-01-09 The appropriation is added to the cache only after the call to "Inflate"
      ' below has successfully calculated the inflated value.
      Dim inflatedValue As Double = foundAppropriation.Inflate(value, fromYear, toYear, method)
      If (fromCache = False) Then
        MyBase.AddItem(foundAppropriation)
      End If
      ' End of 09-01-09

      Return inflatedValue
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Inflates the value using the specified <see cref="Appropriation" />.
    ''' </summary>
    ''' <param name="id">The identifier for an <see cref="Appropriation" /></param>
    ''' <param name="type">Specifies if the "id parameter" is a code or term</param>
    ''' <param name="value">Value in then-year dollars to be inflated.</param>
    ''' <param name="fromYear">The base year used in the inflation calculations.</param>
    ''' <param name="toYear">The desired year for the inflated dollars</param>
    ''' <param name="method">The <see cref="InflationMethodEnum">inflation method</see> to use.</param>
    ''' <returns>The inflated value</returns>
    ''' <remarks>
    ''' <paramref name="fromYear">Base year</paramref> and <paramref name="toYear">Target year</paramref>
    ''' must be valid years.
    '''
    ''' <para>The base year is given as the year in which the appropriated dollars are quoted.</para>
    ''' </remarks>
    Public Function Inflate(ByVal id As String, ByRef type As AppropriationTypeEnum, ByVal value As Double, ByVal fromYear As Short, ByVal toYear As Short, ByVal method As InflationMethodEnum) As Double Implements IAppropriationCache.Inflate
      ' An empty or missing id is rejected before the lookup, the same as in InflateByTerm.
      If (id Is Nothing OrElse id.Length = 0) Then
        Throw New ArgumentException("Code or term must be specified", "id")
      End If

      ' 09-01-09 Wait to add appropriation to cache until inflation is calculated
      ' (see below for more info)
      Dim fromCache As Boolean
      Dim foundAppropriation As Appropriation = FindAppropriation(id, type, True, fromCache)
      'End of 09-01-09

      If (foundAppropriation Is Nothing) Then
        ' The message names the kind of identifier. Any type other than Code or Term gets the
        ' generic wording.
        If (type = AppropriationTypeEnum.Code) Then
          Throw New AppropriationNotFoundException(String.Format("Appropriation code '{0}' not found", id))
        ElseIf (type = AppropriationTypeEnum.Term) Then
          Throw New AppropriationNotFoundException(String.Format("Appropriation term '{0}' not found", id))
        Else
          Throw New AppropriationNotFoundException(String.Format("Appropriation '{0}' not found", id))
        End If
      End If

      ' 09-01-09 The appropriation is added to the cache only after the call to "Inflate"
      ' below has successfully calculated the inflated value.
      Dim inflatedValue As Double = foundAppropriation.Inflate(value, fromYear, toYear, method)
      If (fromCache = False) Then
        MyBase.AddItem(foundAppropriation)
      End If
      ' End of 09-01-09

      Return inflatedValue
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Refreshes the appropriations in this cache with the current annual 
    ''' inflation rates from the active tables.
    ''' </summary>
    ''' --------------------------------------------------------------------
    Public Function Refresh() As Boolean Implements IAppropriationCache.Refresh
      ' Without purge, entries that no active table holds are kept rather than dropped.
      Return Refresh(False)
    End Function

    ''' --------------------------------------------------------------------
    ''' <summary>
    ''' Refreshes the appropriations in this cache and, optionally, removes
    ''' those that cannot be refreshed.
    ''' </summary>
    ''' <returns>True if the cache was modified.</returns>
    ''' <remarks>
    ''' After being initially defined from another <see cref="InflationTable"/>
    ''' an <see cref="Appropriation"/> may be modified if it exists in another
    ''' table that is updated. If the definition is errored while the other 
    ''' table was open, the appropriation is automatically refreshed when the 
    ''' edits are abandoned or saved. This can lead to unexpected results 
    ''' causing certain annual inflation rates to not work properly. Calling 
    ''' this method will update any of these appropriations with the current 
    ''' rates in the other table before 
    ''' the defined calculation is performed.
    ''' </remarks>
    ''' --------------------------------------------------------------------
    Public Function Refresh(ByVal purge As Boolean) As Boolean Implements IAppropriationCache.Refresh

      Dim modified As Boolean

      ' Replace all appropriations that have been superseded by their source, retaining all units.
      Dim cachedAppropriations As WeldeMex.Aceit.Util.Collections.GenericCollection(Of Appropriation) = MyBase.Appropriations
      Dim oldAppropriation As Appropriation
      Dim newAppropriation As Appropriation

      ' Loops over a copy because entries are removed and added inside the loop, and changing the
      ' collection being enumerated would disturb the enumeration.
      For Each oldAppropriation In New ArrayList(cachedAppropriations)
        ' Only active tables are searched, by code, and the first table wins. A cached entry whose
        ' code is in no active table cannot be refreshed: purge removes it, otherwise it is left
        ' as it is.
        newAppropriation = GetActiveAppropriation(oldAppropriation.Code)

        If (newAppropriation IsNot Nothing) Then
          ' Only a strictly later Revision counts as superseding. An equal or older one keeps the
          ' cached definition.
          If (DateTime.Compare(newAppropriation.Revision, oldAppropriation.Revision) > 0) Then
            modified = True

            cachedAppropriations.Remove(oldAppropriation)

            ' The replacement is appended, so it moves to the end of the collection.
            cachedAppropriations.Add(newAppropriation)
          End If
        ElseIf (purge) Then
          modified = True

          cachedAppropriations.Remove(oldAppropriation)
        End If
      Next oldAppropriation

      ' True when at least one entry was replaced or removed.
      Return modified
    End Function

    Public Sub Reset() Implements IAppropriationCache.Reset
      ' Clears the cached appropriations only. The active tables collection keeps its tables.
      MyBase.ClearItems()
    End Sub

#Region "private methods"
    Private Function GetActiveAppropriation(ByVal code As Integer) As Appropriation
      For Each activeTable As InflationTable In mActiveTables
        ' Same first-table-wins order as the searches above.
        Dim foundAppropriation As Appropriation = Appropriation.Find(activeTable.Appropriations, code)
        If (foundAppropriation IsNot Nothing) Then
          Return foundAppropriation
        End If
      Next activeTable

      ' NOTE: Returns <nothing> if not found.
    End Function

    ''' <summary>
    ''' Created once with the object and never replaced, which is what lets ActiveTables return the
    ''' same instance every time.
    ''' </summary>
    Private mActiveTables As InflationTableCollection = New InflationTableCollection
#End Region

  End Class

#End Region

End Namespace
