Option Compare Text

Imports System.IO
Imports WeldeMex.Aceit.Util
Imports WeldeMex.Aceit.Util.Progress
Imports WeldeMex.Aceit.Util.Collections
Imports WeldeMex.Aceit.Librarian.Inflation
Imports WeldeMex.Aceit.Librarian.Methodology
Imports WeldeMex.Aceit.Librarian.Wbs

Public Class DatabaseConverter : Implements IDisposable

	'ACEIT DB Names
	Private Const AceWriteFile As String = "ace.wrt"
	Private Const AceitWriteFile As String = "aceit.wrt"
	Private Const AceDatabase As String = "ace.db"
	Private Const AceitDatabase As String = "aceit.db"
	Private Const CustomDatabase As String = "custom.db"
	Private Const SharedCustomDatabase As String = "sharecus.db"

	'ODBC Data Source Name
	Private Const DataSourceName As String = "TRI ODBC"

	Private Const OsdTablePrefix As String = "OSD Inflation Indices for FY"
	Private Const UsgTableString As String = "US Government Indices for FY {0}"

	Public Event MasterProgress As ProgressEventDelegate
	Public Event OuterProgress As ProgressEventDelegate
	Public Event InnerProgress As ProgressEventDelegate

	''' <summary>
	''' Numeric CER ids are zero-padded to 15 digits so that sorting them as strings gives
	''' numeric order. For example, 42 becomes "000000000000042" and sorts before 100, which
	''' becomes "000000000000100". Non-numeric ids are kept as they are.
	''' </summary>
	Private ReadOnly CerIdNumberFormat As String = New String("0"c, 15)

	Private mPath As String                         'A folder or a DB filename
	Private mIsSystem As Boolean                    'Reflects if mPath points to or contains a system database

	Private Enum DatabaseEnum
		Ace
		Aceit
	End Enum

	'ACEIT DB Connection Objects
	Private mCustomDbConnection As ADODB.Connection
	Private mAceitConnection As ADODB.Connection
	Private mAceConnection As ADODB.Connection

	Public Sub New(ByVal path As String)
		Me.New(path, TriState.UseDefault)
	End Sub

	''' <summary>
	''' CADIT 7 Custom DB Converter
	''' </summary>
	Public Sub New(ByVal path As String, ByVal isSystem As TriState)
		mPath = path

		' An explicit True or False is taken as given. UseDefault makes the type be detected
		' from the file names.
		If isSystem = TriState.True Then
			'they said it was system and we believe, so leave it be
			mIsSystem = True
		ElseIf isSystem = TriState.False Then
			'they said it ws custom and we believe, so leave it be
			mIsSystem = False
		Else
			'hey, tell us what kind of db this is or find out for ourselves
			If Directory.Exists(path) Then
				'this may only have one db
				'or we are unable to tell what kind of db this is
				If File.Exists(Files.JoinNameAndPath(path, AceDatabase)) Then
					' System files are checked before custom ones, so a folder holding both
					' kinds is treated as system. A folder with none of the names throws.
					mIsSystem = True
				ElseIf File.Exists(Files.JoinNameAndPath(path, AceitDatabase)) Then
					mIsSystem = True
				ElseIf File.Exists(Files.JoinNameAndPath(path, AceWriteFile)) Then
					mIsSystem = True
				ElseIf File.Exists(Files.JoinNameAndPath(path, AceitWriteFile)) Then
					mIsSystem = True
				ElseIf File.Exists(Files.JoinNameAndPath(path, CustomDatabase)) Then
					mIsSystem = False
				ElseIf File.Exists(Files.JoinNameAndPath(path, SharedCustomDatabase)) Then
					mIsSystem = False
				Else
					'unable to find databases
					Throw New Exception
				End If
			Else
				' Under Option Compare Text these name comparisons ignore case. Any other file
				' name throws.
				Dim name As String = Files.GetName(path)
				If name = AceDatabase OrElse name = AceitDatabase Then
					mIsSystem = True
				ElseIf name = AceWriteFile OrElse name = AceitWriteFile Then
					mIsSystem = True
				ElseIf name = CustomDatabase OrElse name = SharedCustomDatabase Then
					mIsSystem = False
				Else
					'unable to determine which db this is
					Throw New Exception
				End If
			End If
		End If
	End Sub

	Public ReadOnly Property Path() As String
		Get
			Return mPath
		End Get
	End Property

	Public ReadOnly Property IsSystem() As Boolean
		Get
			Return mIsSystem
		End Get
	End Property

#Region " Root Libraries "
	Public Function GetRootLibrary() As Library
		Dim root As New Library(mIsSystem)
		Dim infLibrary As InflationLibrary = GetInflationLibrary()
		If infLibrary IsNot Nothing Then
			root.Libraries.Add(infLibrary)
		End If

		' With no inflation library, the function ends without a Return and yields Nothing.
		If root.Libraries.Count > 0 Then
			Return root
		End If
	End Function
#End Region

#Region " Inflation Libraries "
	''' <summary>
	''' Extract all appropriations from specified inflation tables, then re-organize the appropriations
	''' by agency into inflation libraries.
	''' </summary>
	Public Function GetInflationLibrary() As InflationLibrary
		Return GetInflationLibrary(Nothing)
	End Function
	''' <summary>
	''' Extract all appropriations from specified inflation tables, then re-organize the appropriations
	''' by agency into inflation libraries.
	''' </summary>
	Public Function GetInflationLibrary(ByVal ParamArray inflationTableNames() As String) As InflationLibrary
		Dim appropriationAccumulator As Integer
		Dim inflationLibrary As New InflationLibrary(mIsSystem)

		'read appropriations to re-organize into a more logical inflation libraries
		Dim inflationSets As InflationSetCollection = Me.GetAppropriationSets(inflationTableNames)
		' Returns Nothing rather than an empty library when no tables were read.
		If inflationSets Is Nothing OrElse inflationSets.Count = 0 Then Return Nothing

		'count number of appropriations to report progress against
		For Each [set] As InflationSet In inflationSets
			Dim aSet As AppropriationSet = TryCast([set], AppropriationSet)
			If aSet IsNot Nothing Then
				appropriationAccumulator += aSet.Appropriations.Count
			End If
		Next

		Dim appropriationsProcessed As Integer
		If Me.IsSystem Then
			'organize into agency specific libraries
			SetProgressStatus(ProgressEventEnum.Master, "Organizing Appropriations...")
			SetProgressStatus(ProgressEventEnum.Outer, String.Empty)
			SetProgressStatus(ProgressEventEnum.Inner, String.Empty)

			InitiateProgress(ProgressEventEnum.Outer)
			Dim inflationLibraries As New LibraryCollection
			Dim osdLibrary As New InflationLibrary("USG", inflationLibrary)
			Dim added As Boolean = False
			For Each [set] As InflationSet In inflationSets
				Dim appropriationSet As AppropriationSet = TryCast([set], AppropriationSet)
				If appropriationSet IsNot Nothing Then
					If appropriationSet.Table.StartsWith(OsdTablePrefix) Then
						' The text after the prefix must parse as a number, or a
						' FormatException is thrown. Leading spaces are accepted, so "OSD
						' Inflation Indices for FY 2010" yields 2010 and is renamed to "US
						' Government Indices for FY 2010".
						Dim baseYear As Int16 = Int16.Parse(appropriationSet.Table.Substring(OsdTablePrefix.Length))
						If baseYear >= 2006 Then
							'rename table to have this new form
							appropriationSet.Table = String.Format(UsgTableString, baseYear)
						End If
					End If
					Dim appropriationTable As New Hashtable
					For Each appropriation As Appropriation In appropriationSet.Appropriations
						appropriationsProcessed += 1
						Me.SetProgression(ProgressEventEnum.Outer, appropriation.Name, appropriationAccumulator, appropriationsProcessed)
						Dim appropriationAgency As String = appropriation.Agency
						' An appropriation with no agency is filed under "OTHER".
						If appropriationAgency Is Nothing OrElse appropriationAgency.Length = 0 Then appropriationAgency = "OTHER"
						' appropriationTable is rebuilt per inflation table, so each table
						' gives every agency its own AppropriationSet.
						Dim appropriationAgencySet As AppropriationSet = DirectCast(appropriationTable(appropriationAgency), AppropriationSet)
						If appropriationAgencySet Is Nothing Then
							' inflationLibraries spans all tables, so sets from several tables
							' for the same agency share one library. That library's place,
							' under USG or at the root, is fixed by the first table that meets
							' the agency.
							Dim agencyLibrary As InflationLibrary = DirectCast(inflationLibraries.Find(appropriationAgency), InflationLibrary)
							If agencyLibrary Is Nothing Then
								' Tables renamed above no longer start with "OSD", so their
								' agencies are placed directly under the root library.
								If mIsSystem AndAlso Strings.StartsWith(appropriationSet.Table, "OSD") Then
									agencyLibrary = New InflationLibrary(appropriationAgency, osdLibrary)
									' The USG library is attached once, and only if some
									' OSD-prefixed table introduces an agency.
									If added = False Then
										inflationLibrary.Libraries.Add(osdLibrary)
										added = True
									End If
									osdLibrary.Libraries.Add(agencyLibrary)
								Else
									agencyLibrary = New InflationLibrary(appropriationAgency, inflationLibrary)
									inflationLibrary.Libraries.Add(agencyLibrary)
								End If
								inflationLibraries.Add(agencyLibrary)
							End If
							appropriationAgencySet = New AppropriationSet
							' The base year comes from the first appropriation seen for the
							' agency in this table. For example, agency OTHER with base year
							' 2010 gives "OTHER BY2010 (revised ...)", with the revision
							' formatted "dd MMM yy" and upper-cased.
							appropriationAgencySet.Name = String.Format("{0} BY{1:0000} (revised {2})", appropriationAgency, appropriation.BaseYear, appropriationSet.Revision.ToString("dd MMM yy").ToUpper)
							appropriationAgencySet.Description = String.Format("{0} Inflation Rates", appropriationAgency)
							appropriationAgencySet.Table = appropriationSet.Table
							appropriationAgencySet.Revision = appropriationSet.Revision
							appropriationAgencySet.IsFiscal = appropriationSet.IsFiscal
							appropriationAgencySet.StartMonth = appropriationSet.StartMonth
							agencyLibrary.InflationSets.Add(appropriationAgencySet)
							appropriationTable.Add(appropriationAgency, appropriationAgencySet)
						End If
						appropriationAgencySet.Appropriations.Add(appropriation)
					Next
				End If
			Next
			Me.FinishProgress(ProgressEventEnum.Outer)
		Else
			'Create a single dummy library to store all extracted inflation sets in
			Dim library As New InflationLibrary("Data imported at " & Now.ToShortDateString & " " & Now.ToShortTimeString, inflationLibrary)
			inflationLibrary.Libraries.Add(library)
			For Each inflationSet As InflationSet In inflationSets
				library.InflationSets.Add(inflationSet)
			Next
		End If

		Return inflationLibrary
	End Function
#End Region

#Region " Methodology Library "
	Public Function GetMethodologyLibrary() As MethodologyLibrary
		Return GetMethodologyLibrary(Nothing)
	End Function
	Public Function GetMethodologyLibrary(ByVal ParamArray cerLibraryNames() As String) As MethodologyLibrary

		Dim methodologyLibrary As New MethodologyLibrary(mIsSystem)
		Dim libraryDefinitions As New DefinitionLibrary

		'Process CERs
		methodologyLibrary.Libraries.AddRange(Me.GetCerLibraries(libraryDefinitions.Definitions, cerLibraryNames))

		'Process Definitions
		If libraryDefinitions.Definitions.Count > 0 Then
			methodologyLibrary.Libraries.Add(libraryDefinitions)
		End If

		' Otherwise the function ends without a Return and yields Nothing.
		If methodologyLibrary.Libraries.Count > 0 OrElse methodologyLibrary.Cers.Count > 0 Then
			Return methodologyLibrary
		End If
	End Function
#End Region

#Region " Wbs Library "
	Public Function GetWbsLibrary() As WbsLibrary
		Return GetWbsLibrary(Nothing)
	End Function
	Public Function GetWbsLibrary(ByVal ParamArray wbsNames() As String) As WbsLibrary

		Dim wbsLibrary As New WbsLibrary(mIsSystem)
		Dim libraryDefinitions As New DefinitionLibrary

		'Process WBS'
		wbsLibrary.Libraries.AddRange(Me.GetExpansionLibraries(libraryDefinitions.Definitions, wbsNames))

		'Process WBS sets
		wbsLibrary.ExpansionSets.AddRange(Me.GetExpansionSets(libraryDefinitions.Definitions))

		'Process Definitions
		If libraryDefinitions.Definitions.Count > 0 Then
			wbsLibrary.Libraries.Add(libraryDefinitions)
		End If

		'Return if library has anything interesting in it.
		If wbsLibrary.Libraries.Count > 0 OrElse wbsLibrary.ExpansionSets.Count > 0 OrElse _
			 wbsLibrary.Expansions.Count > 0 OrElse wbsLibrary.Phases.Count > 0 OrElse _
			 wbsLibrary.Subjects.Count > 0 OrElse wbsLibrary.Variables.Count > 0 Then
			' Otherwise the function ends without a Return and yields Nothing.
			Return wbsLibrary
		End If
	End Function
#End Region

#Region " Inflation Sets "
	''' <summary>
	''' Read inflation tables from the database, then their appropriations and indices.
	''' </summary>
	Public Function GetAppropriationSets() As InflationSetCollection
		Return GetAppropriationSets(Nothing)
	End Function

	''' <summary>
	''' Read inflation tables from the database, then their appropriations and indices.
	''' </summary>
	Public Function GetAppropriationSets(ByVal ParamArray inflationTableNames() As String) As InflationSetCollection

		Dim inflationSets As New InflationSetCollection
		SetProgressStatus(ProgressEventEnum.Master, "Reading Inflation Tables...")
		SetProgressStatus(ProgressEventEnum.Outer, String.Empty)
		SetProgressStatus(ProgressEventEnum.Inner, String.Empty)

		'process each selected inflation table
		InitiateProgress(ProgressEventEnum.Outer, String.Empty)
		Dim infTableRs As ADODB.Recordset = OpenTableRecordset(DatabaseEnum.Aceit, DBA.TABLES.INFTABLE, inflationTableNames)
		Try
			' Only inflation tables whose description ends with "2010" are read. Both branches
			' must call MoveNext or this loop never ends.
			Do While infTableRs IsNot Nothing AndAlso infTableRs.EOF = False
				Dim tableName As String = Convert.ToString(infTableRs.Fields(DBA.INFTABLE.descriptio).Value)

				If tableName.EndsWith("2010") = False Then
					infTableRs.MoveNext()
					Continue Do
				Else
					' The outer total is the full record count, including skipped tables, so
					' progress can finish below 100%.
					SetProgression(ProgressEventEnum.Outer, tableName, CType(infTableRs.RecordCount, Integer), CType(infTableRs.AbsolutePosition, Integer))
					InitiateProgress(ProgressEventEnum.Inner, String.Empty)

					Dim inflationSet As New AppropriationSet(mIsSystem)   'We will return this one
					inflationSet.Name = tableName
					inflationSet.Table = tableName
					inflationSet.Description = tableName
					inflationSet.Revision = Convert.ToDateTime(infTableRs.Fields(DBA.INFTABLE.asofdate).Value)
					Dim yearType As String = Convert.ToString(infTableRs.Fields(DBA.INFTABLE.yeartype).Value)
					' A yeartype of "T" marks a fiscal-year table. Under Option Compare Text a
					' lowercase "t" also matches.
					inflationSet.IsFiscal = yearType = "T"
					If inflationSet.IsFiscal Then
						' fystartmon is stored as a date, and only its month is kept. A
						' non-fiscal set leaves StartMonth unset.
						Dim fyStartMonth As DateTime = Convert.ToDateTime(infTableRs.Fields(DBA.INFTABLE.fystartmon).Value)
						inflationSet.StartMonth = System.Convert.ToInt16(fyStartMonth.Month)
					End If
					Dim appropriations As AppropriationCollection = inflationSet.Appropriations

					Dim apprTableRs As ADODB.Recordset = OpenAppropriationRecordset(tableName)
					Try
						Do While apprTableRs IsNot Nothing AndAlso apprTableRs.EOF = False
							Dim apprTitle As String = Convert.ToString(apprTableRs.Fields(DBA.APPROP.descriptio).Value)
							Dim apprId As String = Convert.ToString(apprTableRs.Fields(DBA.APPROP.appid).Value)

							SetProgression(ProgressEventEnum.Inner, apprTitle, CType(apprTableRs.RecordCount, Integer), CType(apprTableRs.AbsolutePosition, Integer))

							Dim appropriation As New Appropriation(inflationSet)
							appropriation.Name = apprTitle
							appropriation.Term = Convert.ToString(apprTableRs.Fields(DBA.APPROP.term).Value)
							appropriation.Agency = Convert.ToString(apprTableRs.Fields(DBA.APPROP.agency).Value)
							appropriation.Currency = Convert.ToString(apprTableRs.Fields(DBA.APPROP.currency).Value)
							appropriation.Phase = Convert.ToString(apprTableRs.Fields(DBA.APPROP.phase).Value)
							appropriation.SourceCode = Convert.ToString(apprTableRs.Fields(DBA.APPROP.sourcecode).Value)
							appropriation.SourceDescription = Convert.ToString(apprTableRs.Fields(DBA.APPROP.sourcedesc).Value)
							appropriation.BaseYear = System.Convert.ToInt16(apprTableRs.Fields(DBA.APPROP.baseyear).Value)
							appropriation.Revision = Convert.ToDateTime(apprTableRs.Fields(DBA.APPROP.revisionda).Value)
							appropriation.Code = System.Convert.ToInt32(apprId)
							Dim inflationRatesSet As InflationRatesCollection = appropriation.InflationRates

							Dim indicesTableRs As ADODB.Recordset = OpenIndicesRecordset(tableName, apprId)
							Try
								Do While indicesTableRs IsNot Nothing AndAlso indicesTableRs.EOF = False

									'Get next inflation rate set
									Dim indexYear As Int16 = System.Convert.ToInt16(indicesTableRs.Fields(DBA.INDICES.year).Value)
									Dim indexRate As New InflationRates(indexYear)
									indexRate.Compound = Convert.ToDouble(indicesTableRs.Fields(DBA.INDICES.raw).Value)
									indexRate.Composite = Convert.ToDouble(indicesTableRs.Fields(DBA.INDICES.weighted).Value)
									inflationRatesSet.Add(indexRate)
									indicesTableRs.MoveNext()
								Loop
							Finally
								If indicesTableRs IsNot Nothing Then indicesTableRs.Close()
							End Try

							'add the new appropriation to the inflation set's appropriations collection
							appropriations.Add(appropriation)

							'move to next appropriation
							apprTableRs.MoveNext()
						Loop
					Finally
						If apprTableRs IsNot Nothing Then apprTableRs.Close()
					End Try

					'add to our collection of inflation sets
					inflationSets.Add(inflationSet)

					'move to next inflation table
					infTableRs.MoveNext()
				End If
			Loop
		Finally
			' The Finally blocks close every recordset even when a progress handler cancels.
			' Cancellation is thrown from RaiseProgressEvent.
			If infTableRs IsNot Nothing Then infTableRs.Close()
			Me.FinishProgress(ProgressEventEnum.Inner)
			Me.FinishProgress(ProgressEventEnum.Outer)
		End Try

		Return inflationSets
	End Function
#End Region

#Region " Expansion Libraries "
	Public Function GetExpansionLibraries(ByVal definitions As DefinitionCollection) As LibraryCollection
		Return GetExpansionLibraries(definitions, Nothing)
	End Function
	Public Function GetExpansionLibraries(ByVal definitions As DefinitionCollection, ByVal ParamArray wbsNames() As String) As LibraryCollection
		Dim libraryCollection As New LibraryCollection
		SetProgressStatus(ProgressEventEnum.Master, "Reading Expansion Libraries...")
		SetProgressStatus(ProgressEventEnum.Outer, String.Empty)
		SetProgressStatus(ProgressEventEnum.Inner, String.Empty)

		'process each selected WBS
		InitiateProgress(ProgressEventEnum.Outer)
		Dim wbsRecordset As ADODB.Recordset = OpenTableRecordset(DatabaseEnum.Ace, DBA.TABLES.WBS, wbsNames)
		Try
			Do While wbsRecordset IsNot Nothing AndAlso wbsRecordset.EOF = False
				Dim wbsName As String = Convert.ToString(wbsRecordset.Fields(DBA.WBS.descriptio).Value)
				Dim wbsId As String = Convert.ToString(wbsRecordset.Fields(DBA.WBS.wbsid).Value)
				SetProgression(ProgressEventEnum.Outer, wbsName, CType(wbsRecordset.RecordCount, Integer), CType(wbsRecordset.AbsolutePosition, Integer))

				' Only the WBS named "FAA Standard WBS" is read. Under Option Compare Text the
				' match ignores case, and other rows are still stepped past.
				If wbsName = "FAA Standard WBS" Then
					Dim wbsLibrary As New WbsLibrary(wbsName, mIsSystem)
					Dim expansions As ExpansionCollection = wbsLibrary.Expansions
					wbsLibrary.Definition.Content = Me.GetDefinitionContent(wbsRecordset.Fields(DBA.WBS.definition).Value)

					Dim itemsRecordset As ADODB.Recordset = OpenWbsItemsRecordset(wbsId, mIsSystem)
					Try
						Do While itemsRecordset IsNot Nothing AndAlso itemsRecordset.EOF = False
							Dim expansion As Expansion = ReadExpansion(itemsRecordset)
							If expansion IsNot Nothing Then
								expansions.Add(expansion)
								AddDefinition(definitions, DBA.TABLES.WBSDEF, expansion.DefinitionKeyword)
							End If
							itemsRecordset.MoveNext()
						Loop
					Finally
						If itemsRecordset IsNot Nothing Then itemsRecordset.Close()
					End Try

					libraryCollection.Add(wbsLibrary)

				End If

				wbsRecordset.MoveNext()

			Loop
		Finally
			If wbsRecordset IsNot Nothing Then wbsRecordset.Close()
			Me.FinishProgress(ProgressEventEnum.Outer)
		End Try

		Return libraryCollection
	End Function
#End Region

#Region " Cer Libraries "
	Public Function GetCerLibraries(ByVal definitions As DefinitionCollection) As LibraryCollection
		Return GetCerLibraries(definitions, Nothing)
	End Function
	Public Function GetCerLibraries(ByVal definitions As DefinitionCollection, ByVal ParamArray cerLibraryNames() As String) As LibraryCollection

		Dim libraryCollection As New LibraryCollection
		SetProgressStatus(ProgressEventEnum.Master, "Reading CER Libraries...")
		SetProgressStatus(ProgressEventEnum.Outer, String.Empty)
		SetProgressStatus(ProgressEventEnum.Inner, String.Empty)

		'process each selected CER Library
		InitiateProgress(ProgressEventEnum.Outer, String.Empty)
		Dim cerLibraryRecordset As ADODB.Recordset = OpenTableRecordset(DatabaseEnum.Ace, DBA.TABLES.CERLIB, cerLibraryNames)
		Try
			Do While cerLibraryRecordset IsNot Nothing AndAlso cerLibraryRecordset.EOF = False
				Dim cerLibraryName As String = Convert.ToString(cerLibraryRecordset.Fields(DBA.CERLIB.descriptio).Value)
				' Only the "USCM8 CERs" library is read. Other libraries are skipped without a
				' progress update.
				If cerLibraryName = "USCM8 CERs" Then  'we are incapable of dealing with USAF CERs at this time
					SetProgression(ProgressEventEnum.Outer, cerLibraryName, CType(cerLibraryRecordset.RecordCount, Integer), CType(cerLibraryRecordset.AbsolutePosition, Integer))
					InitiateProgress(ProgressEventEnum.Inner, String.Empty)

					Dim cerLibrary As New MethodologyLibrary(cerLibraryName, mIsSystem)
					cerLibrary.Definition.Content = Me.GetDefinitionContent(cerLibraryRecordset.Fields(DBA.CERLIB.definition).Value)

					cerLibrary.Cers.AddRange(Me.GetCers(cerLibraryName, definitions))

					libraryCollection.Add(cerLibrary)
				End If

				'goto next CER Library
				cerLibraryRecordset.MoveNext()
			Loop
		Finally
			If cerLibraryRecordset IsNot Nothing Then cerLibraryRecordset.Close()
			Me.FinishProgress(ProgressEventEnum.Outer)
		End Try

		Return libraryCollection
	End Function
#End Region

#Region " Expansion Sets "
	Public Function GetExpansionSets(ByVal definitions As DefinitionCollection) As ExpansionSetCollection

		Dim sets As New ExpansionSetCollection
		SetProgressStatus(ProgressEventEnum.Master, "Reading Expansion Sets...")
		SetProgressStatus(ProgressEventEnum.Outer, String.Empty)
		SetProgressStatus(ProgressEventEnum.Inner, String.Empty)

		InitiateProgress(ProgressEventEnum.Outer, String.Empty)

		' Every row of the database's WBSITEMS table. The items of each expansion set are read
		' from here.
		Dim iRs As ADODB.Recordset = OpenTableRecordset(DatabaseEnum.Ace, DBA.TABLES.WBSITEMS)

		Dim setRs As ADODB.Recordset = OpenDistinctWbsItemsRecordset()
		Try
			Do While setRs IsNot Nothing AndAlso setRs.EOF = False
				Dim setId As String = Convert.ToString(setRs.Fields(0).Value)
				SetProgression(ProgressEventEnum.Outer, setId, CType(setRs.RecordCount, Integer), CType(setRs.AbsolutePosition, Integer))
				InitiateProgress(ProgressEventEnum.Inner)

				Dim set_ As New ExpansionSet
				set_.Id = setId

				' Only the NEWFAA set and sets starting with NFAA are filled. The set is added
				' before its items, so it is kept even if no WBSITEMS row matches.
				If setId = "NEWFAA" OrElse setId.StartsWith("NFAA") Then
					sets.Add(setId, set_)
					' The whole WBSITEMS recordset is rescanned for every set, so the work grows
					' with sets times rows.
					iRs.MoveFirst()
					Do While iRs IsNot Nothing AndAlso iRs.EOF = False
						If setId = Convert.ToString(iRs.Fields(DBA.WBSITEMS.parentid).Value) Then
							Dim itemName As String = Convert.ToString(iRs.Fields(DBA.WBSITEMS.itemname).Value)
							SetProgression(ProgressEventEnum.Inner, itemName, CType(iRs.RecordCount, Integer), CType(iRs.AbsolutePosition, Integer))
							Dim expansionWbs As Expansion = Me.ReadExpansion(iRs)
							If expansionWbs IsNot Nothing Then
								set_.Expansions.Add(expansionWbs)
								Me.AddDefinition(definitions, DBA.TABLES.WBSDEF, expansionWbs.DefinitionKeyword)
							End If
						End If
						iRs.MoveNext()
					Loop
				End If
				setRs.MoveNext()
			Loop
		Finally
			If setRs IsNot Nothing Then setRs.Close()
			If iRs IsNot Nothing Then iRs.Close()

			'clean up progress stuff
			Me.FinishProgress(ProgressEventEnum.Inner)
			Me.FinishProgress(ProgressEventEnum.Outer)
		End Try

		Return sets

	End Function
#End Region

	Public Function GetVariables(ByVal definitions As DefinitionCollection) As VariableCollection
		Dim definedVariables As New VariableCollection
		SetProgressStatus(ProgressEventEnum.Master, "Reading Parameters/Variables...")
		SetProgressStatus(ProgressEventEnum.Outer, String.Empty)

		InitiateProgress(ProgressEventEnum.Outer)
		Dim defVarRs As ADODB.Recordset = Me.OpenTableRecordset(DatabaseEnum.Ace, DBA.TABLES.PARAM)
		Try
			Do While defVarRs IsNot Nothing AndAlso defVarRs.EOF = False
				Dim description As String = Convert.ToString(defVarRs.Fields(DBA.PARAM.descriptio).Value)
				SetProgression(ProgressEventEnum.Outer, description, CType(defVarRs.RecordCount, Integer), CType(defVarRs.AbsolutePosition, Integer))

				Dim variable As New Variable

				variable.Name = Convert.ToString(defVarRs.Fields(DBA.PARAM.varname).Value)
				variable.Description = Convert.ToString(defVarRs.Fields(DBA.PARAM.descriptio).Value)
				variable.DefinitionKeyword = Convert.ToString(defVarRs.Fields(DBA.PARAM.defid).Value)
				variable(FieldIdEnum.FiscalYear) = Convert.ToString(defVarRs.Fields(DBA.PARAM.fy).Value)
				variable(FieldIdEnum.Units) = Convert.ToString(defVarRs.Fields(DBA.PARAM.units).Value)
				variable(FieldIdEnum.Fee) = Convert.ToString(defVarRs.Fields(DBA.PARAM.fee).Value)
				variable(FieldIdEnum.GeneralAndAdministrative) = Convert.ToString(defVarRs.Fields(DBA.PARAM.ga).Value)
				variable(FieldIdEnum.Overhead) = Convert.ToString(defVarRs.Fields(DBA.PARAM.overhead).Value)
				variable(FieldIdEnum.LearningSlope) = Convert.ToString(defVarRs.Fields(DBA.PARAM.lrnslope).Value)
				variable(FieldIdEnum.Theory) = Convert.ToString(defVarRs.Fields(DBA.PARAM.theory).Value)
				variable(FieldIdEnum.ReferenceCost) = Convert.ToString(defVarRs.Fields(DBA.PARAM.refcost).Value)
				variable(FieldIdEnum.RateSlope) = Convert.ToString(defVarRs.Fields(DBA.PARAM.rateslope).Value)
				variable(FieldIdEnum.PercentSpent) = Convert.ToString(defVarRs.Fields(DBA.PARAM.pctspent).Value)
				variable(FieldIdEnum.PercentTime) = Convert.ToString(defVarRs.Fields(DBA.PARAM.pcttime).Value)
				variable(FieldIdEnum.Peakness) = Convert.ToString(defVarRs.Fields(DBA.PARAM.peakness).Value)

				' Variable definitions are looked up in WBSDEF.
				Me.AddDefinition(definitions, DBA.TABLES.WBSDEF, variable.DefinitionKeyword)

				definedVariables.Add(variable)
				defVarRs.MoveNext()
			Loop
		Finally
			If defVarRs IsNot Nothing Then defVarRs.Close()
			Me.FinishProgress(ProgressEventEnum.Outer)
		End Try

		Return definedVariables
	End Function

#Region " Cers "

	Public Function GetCers(ByVal libraryName As String, ByVal definitions As DefinitionCollection) As CerCollection
		Dim cers As New CerCollection
		Dim cerBaseArray() As CerBase, count As Integer
		Dim cerIdArray() As String, indentArray() As Integer

		'goto CER table collecting the CERs in the current CER library
		Me.InitiateProgress(ProgressEventEnum.Inner, String.Empty)
		count = 0 'the number of cers we will find in this library
		Dim cerTableRs As ADODB.Recordset = OpenCerRecordset(libraryName)
		Try
			' RecordCount is usable here because OpenRecordset uses a client-side static
			' cursor. A failed or empty query leaves count at 0, and an empty collection is
			' returned.
			If cerTableRs IsNot Nothing AndAlso cerTableRs.RecordCount > 0 Then
				count = cerTableRs.RecordCount
				ReDim cerBaseArray(count - 1)
				ReDim cerIdArray(count - 1)
				ReDim indentArray(count - 1)
				Dim cx As Integer = 0
				Do While cerTableRs.EOF = False

					'get the CER's "Description"
					'this will be used to describe the CER in the methodology window
					'its leading spaces give the CER's level within the library
					Dim cerDescription As String = Convert.ToString(cerTableRs.Fields(DBA.CER.descriptio).Value)
					If cerDescription Is Nothing Then cerDescription = String.Empty
					' The inner total is count + 2: one step per row, then one for sorting and
					' one for grouping. With 10 CERs the steps run 1..10, sorting reports 11
					' of 12, and grouping reports 12 of 12.
					Me.SetProgression(ProgressEventEnum.Inner, cerDescription.Trim, count + 2, cx + 1)

					Dim cerId As Object = cerTableRs.Fields(DBA.CER.cerid).Value
					If IsNumeric(cerId) Then
						cerIdArray(cx) = System.Convert.ToInt32(cerId).ToString(CerIdNumberFormat)
					Else
						cerIdArray(cx) = Convert.ToString(cerId)
					End If

					'get the CER's definition
					Dim cerDefinition As String = Convert.ToString(cerTableRs.Fields(DBA.CER.defid).Value)
					Me.AddDefinition(definitions, DBA.TABLES.CERDEF, cerDefinition)

					'get the level of the CER within the library based on the count of the number of
					'leading spaces the current cer has.  ie. a cer group having zero leading spaces
					'will have a level of zero
					indentArray(cx) = Me.CountLeadingSpaces(cerDescription)
					' Only leading spaces count toward the level, and they are removed only
					' after counting. Tabs are not counted.
					cerDescription = cerDescription.TrimStart(" "c)
					Dim cerStatus As String = Convert.ToString(cerTableRs.Fields(DBA.CER.status).Value)
					Dim cerEquation As String = Convert.ToString(cerTableRs.Fields(DBA.CER.equation).Value)
					' Under Option Compare Text this test ignores case. A HEADER row that has
					' an equation is built as a plain Cer.
					If cerStatus = "HEADER" AndAlso cerEquation = String.Empty Then
						'create cer group - even if they have no children
						Dim cerGroup As New CerGroup
						cerGroup.Description = cerDescription
						cerGroup.DefinitionKeyword = cerDefinition
						cerBaseArray(cx) = cerGroup
					Else
						'create a cer object and populate it with it's data
						Dim cer As New Cer
						cer.Description = cerDescription
						cer.DefinitionKeyword = cerDefinition
						cer.PhaseCodes.AddRange(Me.ParseCsvField(cerTableRs.Fields(DBA.CER.phases).Value))
						cer.Values.AddRange(Me.ParseCsvField(cerTableRs.Fields(DBA.CER.cersubject).Value))
						cer.Equation.Parse(Convert.ToString(cerTableRs.Fields(DBA.CER.equation).Value))
						cer(FieldIdEnum.FiscalYear) = Convert.ToString(cerTableRs.Fields(DBA.CER.fy).Value)
						cer(FieldIdEnum.ReferenceCost) = Convert.ToString(cerTableRs.Fields(DBA.CER.refcost).Value)
						cer(FieldIdEnum.Fee) = Convert.ToString(cerTableRs.Fields(DBA.CER.fee).Value)
						cer(FieldIdEnum.Units) = Convert.ToString(cerTableRs.Fields(DBA.CER.units).Value)
						cer(FieldIdEnum.GeneralAndAdministrative) = Convert.ToString(cerTableRs.Fields(DBA.CER.ga).Value)
						cer(FieldIdEnum.Overhead) = Convert.ToString(cerTableRs.Fields(DBA.CER.overhead).Value)
						cer(FieldIdEnum.LearningSlope) = Convert.ToString(cerTableRs.Fields(DBA.CER.lrnslope).Value)
						cer(FieldIdEnum.RateSlope) = Convert.ToString(cerTableRs.Fields(DBA.CER.rateslope).Value)
						cer(FieldIdEnum.Theory) = Convert.ToString(cerTableRs.Fields(DBA.CER.theory).Value)
						cer(FieldIdEnum.PercentSpent) = Convert.ToString(cerTableRs.Fields(DBA.CER.pctspent).Value)
						cer(FieldIdEnum.PercentTime) = Convert.ToString(cerTableRs.Fields(DBA.CER.pcttime).Value)
						cer(FieldIdEnum.Peakness) = Convert.ToString(cerTableRs.Fields(DBA.CER.peakness).Value)
						cer(FieldIdEnum.RiskForm) = Convert.ToString(cerTableRs.Fields(DBA.CER.riskform).Value)
						cer(FieldIdEnum.LowInterpretation) = Convert.ToString(cerTableRs.Fields(DBA.CER.lowintr).Value)
						cer(FieldIdEnum.HighInterpretation) = Convert.ToString(cerTableRs.Fields(DBA.CER.highintr).Value)
						cer(FieldIdEnum.VerySimilarLowRange) = Convert.ToString(cerTableRs.Fields(DBA.CER.vsimlow).Value)
						cer(FieldIdEnum.VerySimilarHighRange) = Convert.ToString(cerTableRs.Fields(DBA.CER.vsimhigh).Value)
						cer(FieldIdEnum.SimilarLowRange) = Convert.ToString(cerTableRs.Fields(DBA.CER.simlow).Value)
						cer(FieldIdEnum.SimilarHighRange) = Convert.ToString(cerTableRs.Fields(DBA.CER.simhigh).Value)
						cer(FieldIdEnum.SomewhatDifferentLowRange) = Convert.ToString(cerTableRs.Fields(DBA.CER.sdifflow).Value)
						cer(FieldIdEnum.SomewhatDifferentHighRange) = Convert.ToString(cerTableRs.Fields(DBA.CER.sdiffhigh).Value)
						cer(FieldIdEnum.VeryDifferentLowRange) = Convert.ToString(cerTableRs.Fields(DBA.CER.difflow).Value)
						cer(FieldIdEnum.VeryDifferentHighRange) = Convert.ToString(cerTableRs.Fields(DBA.CER.diffhigh).Value)
						cerBaseArray(cx) = cer
					End If
					'goto the next cer
					cerTableRs.MoveNext()
					cx += 1
				Loop
			End If
		Finally
			If cerTableRs IsNot Nothing Then cerTableRs.Close()
		End Try

		'now that we know how many cers we have, we can sort and group them
		If count > 0 Then
			Me.SetProgression(ProgressEventEnum.Inner, count + 2, count + 1)
			Me.SetProgressStatus(ProgressEventEnum.Inner, "Sorting CERs")

			'sort the cerBaseArray using the InsertionSort algorithm
			'which sorts on the virtual key (cer number)
			SortCers(cerBaseArray, cerIdArray, indentArray, New CaseInsensitiveComparer)

			Me.SetProgression(ProgressEventEnum.Inner, count + 2, count + 2)
			Me.SetProgressStatus(ProgressEventEnum.Inner, "Grouping CERs")

			'put the cers into their groups
			'the stack holds the open groups with their indent values,
			'the deepest group on top
			Dim cerIndentStack As New AssociativeStack
			' Example with sorted indents 0 (group A), 2 (group B), 4 (cer c), 2 (cer d), 0
			' (cer e). Here c goes into B, d goes into A because B is popped, and e is
			' top-level. An indented CER with no open group above it becomes top-level.
			For cx2 As Integer = 0 To count - 1
				Dim cer As CerBase = cerBaseArray(cx2)
				' An equal indent also closes the group, so a sibling of a group never becomes
				' its child.
				Do While cerIndentStack.Count > 0 AndAlso DirectCast(cerIndentStack.Value, Integer) >= indentArray(cx2)
					'the current cer is not a child of the topmost group,
					'so that group is closed
					cerIndentStack.Pop()
				Loop
				If cerIndentStack.Count > 0 Then
					'this is how sub-groups stay grouped
					CType(cerIndentStack.Peek, CerGroup).Cers.Add(cer)
				Else
					'this is a stand alone cer
					cers.Add(cer)
				End If
				If TypeOf cer Is CerGroup Then
					'a group takes the following cers with a greater indent
					cerIndentStack.Push(cer, indentArray(cx2))
				End If
			Next
		End If

		'return all the sorted and grouped cers
		Me.FinishProgress(ProgressEventEnum.Inner)
		Return cers
	End Function

#End Region '/ Cers

#Region " IDisposible "

	Public Sub Dispose() Implements IDisposable.Dispose
		Me.Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
	''' <summary>
	''' The disposing flag is not consulted: all three connections are closed on either path.
	''' </summary>
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		Me.CloseConnection(mCustomDbConnection)
		Me.CloseConnection(mAceitConnection)
		Me.CloseConnection(mAceConnection)
	End Sub

#End Region

#Region " Support Functions "

	Private Function ReadExpansion(ByVal wbsItemsRecordset As ADODB.Recordset) As Expansion

		'create and populate the Expansion object with data from the Recordset
		Dim expansion As New Expansion

		'All WBS Items seem to have a unique id in the UniqueId field
		'All SubWbs Items seem to have an id number also stored as the
		'result of the "expansioni" field normally used in a join operation
		'to find the name of the corresponding subordinate Expansion
		Dim expansionWbsi As String = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.expansioni).Value)
		' An empty expansioni or "0" means the item has no sub-expansion, and ExpansionId is
		' left unset.
		If expansionWbsi IsNot Nothing AndAlso expansionWbsi.Length > 0 AndAlso expansionWbsi <> "0" Then
			expansion.ExpansionId = expansionWbsi
		End If
		expansion.Description = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.itemname).Value)
		expansion.UniqueId = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.uniqueid).Value)
		expansion.AppropriationId = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.approp).Value)
		expansion.WbsNumber = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.wbsnumber).Value)
		expansion.CesNumber = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.cesnumber).Value)

		expansion.DefinitionKeyword = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.defid).Value)
		expansion.SubjectKeyword = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.cersubject).Value)

		expansion.PhaseCode = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.phase).Value)

		expansion.ExecCode = Convert.ToString(wbsItemsRecordset.Fields(DBA.WBSITEMS.execcodes).Value)

		Return expansion
	End Function

	''' <summary>
	''' Add the definition from the Definitions table to the definition library
	''' if it hasn't been added already.  Returns True if the definition
	''' has been added or was found here, and False indicates that there was
	''' a problem adding the definition - the definition probably doesn't exist
	''' </summary>
	''' <param name="definitions">A reference to the definition collection</param>
	Private Function AddDefinition(ByVal definitions As DefinitionCollection, ByVal table As DBA.TABLES, ByVal keyword As String) As Boolean
		' Keywords already in the collection are not fetched again, so definitions shared by
		' several items appear once. The function returns False when the collection is Nothing
		' or the keyword is empty or not found.
		If definitions IsNot Nothing Then
			Dim def As Definition = definitions.Find(keyword)
			If def IsNot Nothing Then
				'Check if this definition is already in our library
				Return True
			Else
				def = GetDefinition(table, keyword)
				If def IsNot Nothing Then
					definitions.Add(def)
					Return True
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Get the definition from the DEFINITIONS table
	''' </summary>
	Private Function GetDefinition(ByVal table As DBA.TABLES, ByVal keyword As String) As Definition
		If keyword IsNot Nothing AndAlso keyword.Length > 0 Then
			Dim defIdRs As ADODB.Recordset = Me.OpenDefinitionRecordset(table, keyword)
			Try
				If defIdRs IsNot Nothing AndAlso defIdRs.RecordCount > 0 Then
					' Content is the second column of the definition table. An empty result
					' gives Nothing.
					Dim content As String = Me.GetDefinitionContent(defIdRs.Fields(1).Value)
					Return New Definition(keyword, content)
				End If
			Finally
				If defIdRs IsNot Nothing Then defIdRs.Close()
			End Try
		End If
	End Function

	''' <summary>
	''' Get the definition content as a string
	''' </summary>
	Private Function GetDefinitionContent(ByVal binaryData As Object) As String
		If IsDBNull(binaryData) = False AndAlso TypeOf binaryData Is Byte() Then
			' Bytes are decoded as ASCII, so any byte above 127 becomes '?'. DBNull or a
			' non-byte value returns Nothing.
			Return Text.Encoding.ASCII.GetString(CType(binaryData, Byte()))
		End If
	End Function

	''' <summary>
	''' Create and populate a cerName array from the CsvString
	''' </summary>
	Private Function ParseCsvField(ByVal csvData As Object) As String()
		' DBNull, a non-string value or an empty string gives an empty array.
		If IsDBNull(csvData) = False AndAlso TypeOf csvData Is String Then
			Dim csvString As String = CType(csvData, String)
			If csvString.Length > 0 Then
				'parse each phase from the csvString into the phase array
				Return Strings.ParseCsvString(csvString)
			End If
		End If
		Return New String() {}
	End Function

	''' <summary>
	''' Read the key and value from the specified table, and use the value to sort the table.
	''' WARNING!  The total number of pairs cannot exceed the upper limit of Integers.
	''' </summary>
	Private Function GetHashtable(ByVal database As DatabaseEnum, ByVal table As DBA.TABLES, _
																ByVal keyFieldIndex As Integer, ByVal valueFieldIndex As Integer) As Hashtable

		Dim table_ As New Hashtable
		Dim rs As ADODB.Recordset = OpenTableRecordset(GetConnection(database), table)
		If rs IsNot Nothing Then
			Try
				'Sort table by value
				rs.Sort = String.Format("{0} ASC", rs.Fields(valueFieldIndex).Name)

				'Add each pair to the table
				Do While rs.EOF = False
					Dim key As String = Convert.ToString(rs.Fields(keyFieldIndex).Value)
					Dim value As String = Convert.ToString(rs.Fields(valueFieldIndex).Value)
					' A duplicate key makes Hashtable.Add throw. The Sort above only changes
					' the order rows are read in.
					table_.Add(key, value)    'Save the pair
					rs.MoveNext()
				Loop
			Finally
				If rs IsNot Nothing Then rs.Close()
			End Try
		End If

		Return table_
	End Function

	Private Function OpenAppropriationRecordset(ByVal inflationTableName As String) As ADODB.Recordset
		' The Static template is built once and then reused, with the {0} and {1} placeholders
		' filled per call from quote-escaped values.
		Static selectStatement As String = BuildSelectStatement(FormSelectAllClause("APPROP"), _
																FormFromClause("INFTABLE", "APPROP"), _
																"INFTABLE.inftableid = APPROP.inftableid", _
																"INFTABLE.descriptio = '{0}'")
		Return OpenRecordset(GetConnection(DatabaseEnum.Aceit), String.Format(selectStatement, EscapeSqlText(inflationTableName)))
	End Function

	Private Function OpenIndicesRecordset(ByVal inflationTableName As String, ByVal appropriationId As String) As ADODB.Recordset
		Static selectStatement As String = BuildSelectStatement(FormSelectAllClause("INDICES"), _
																FormFromClause("APPROP", "INFTABLE", "INDICES"), _
																"INFTABLE.descriptio = '{0}'", _
																"APPROP.inftableid = INFTABLE.inftableid", _
																"APPROP.inftableid = INDICES.inftableid", _
																"APPROP.appid = INDICES.appid", _
																"APPROP.appid = '{1}'")
		Return OpenRecordset(GetConnection(DatabaseEnum.Aceit), String.Format(selectStatement, EscapeSqlText(inflationTableName), EscapeSqlText(appropriationId)))
	End Function

	Private Function OpenDistinctWbsItemsRecordset() As ADODB.Recordset
		Static selectStatement As String = BuildSelectStatement("DISTINCT WBSITEMS.parentid", _
																FormFromClause("WBSITEMS"), _
																"Not parentid = 'SYSTEM'", "Not parentid = 'CUSTOM'")
		Return OpenRecordset(GetConnection(DatabaseEnum.Ace), selectStatement)
	End Function

	Private Function OpenWbsItemsRecordset(ByVal parentId As String) As ADODB.Recordset
		Static selectStatement As String = BuildSelectStatement(FormSelectAllClause(), _
																FormFromClause("WBSITEMS"), _
																"parentid = '{0}' Order by wbsorder ASC")
		Return OpenRecordset(GetConnection(DatabaseEnum.Ace), String.Format(selectStatement, EscapeSqlText(parentId)))
	End Function

	Private Function OpenWbsItemsRecordset(ByVal wbsId As String, ByVal isSystem As Boolean) As ADODB.Recordset
		Static selectStatement As String = BuildSelectStatement(FormSelectAllClause(), _
																FormFromClause("WBSITEMS", "WBS"), _
																"WBSITEMS.parentid = '{0}'", _
																"WBSITEMS.expansioni = WBS.wbsid", _
																"WBSITEMS.expansioni = '{1}'")
		' parentid SYSTEM or CUSTOM selects the top-level items of the system or custom WBS.
		' The join keeps only rows whose expansioni names an existing WBS.
		Return OpenRecordset(GetConnection(DatabaseEnum.Ace), String.Format(selectStatement, Strings.IIf(isSystem, "SYSTEM", "CUSTOM"), EscapeSqlText(wbsId)))	 'system has the wbs
	End Function

	Private Function OpenCerRecordset(ByVal cerLibraryDescription As String) As ADODB.Recordset
		Static selectStatement As String = BuildSelectStatement(FormSelectAllClause("CER"), _
																FormFromClause("CERLIB", "CER"), _
																"CERLIB.cerlibid = CER.cerlibid", _
																"CERLIB.descriptio = '{0}'")
		Return OpenRecordset(GetConnection(DatabaseEnum.Ace), String.Format(selectStatement, EscapeSqlText(cerLibraryDescription)))
	End Function

	Private Function OpenDefinitionRecordset(ByVal table As DBA.TABLES, ByVal definitionKeyword As String) As ADODB.Recordset
		Static selectStatement As String = BuildSelectStatement(FormSelectAllClause(), _
																FormFromClause("{0}"), _
																"{0}.defid = '{1}'")
		' {0} is the table enum name, used both as the table and as the column prefix. For
		' example, CERDEF gives "SELECT * FROM CERDEF WHERE CERDEF.defid = '...'".
		Return OpenRecordset(GetConnection(DatabaseEnum.Ace), String.Format(selectStatement, table, EscapeSqlText(definitionKeyword)))
	End Function

	Private Function OpenTableRecordset(ByVal database As DatabaseEnum, ByVal table As DBA.TABLES, ByVal ParamArray descriptions() As String) As ADODB.Recordset
		Return OpenTableRecordset(GetConnection(database), table, descriptions)
	End Function

	Private Function OpenTableRecordset(ByVal connection As ADODB.Connection, ByVal table As DBA.TABLES, ByVal ParamArray descriptions() As String) As ADODB.Recordset
		Dim where() As String, selectStatement As String
		' Nothing or an empty list means no WHERE clause, so every row of the table is
		' returned.
		If descriptions IsNot Nothing AndAlso descriptions.Length > 0 Then
			where = New String() {FormFilterClause(table.ToString & ".descriptio", descriptions)}
		End If
		selectStatement = BuildSelectStatement(FormSelectAllClause, FormFromClause(table.ToString), where)
		Return OpenRecordset(connection, selectStatement)
	End Function

	'Can return nothing
	Private Function OpenRecordset(ByVal connection As ADODB.Connection, ByVal sqlStatement As String) As ADODB.Recordset
		' Any failure returns Nothing, whether from a missing connection, Open or MoveFirst.
		' Every caller tests for Nothing before reading.
		Try
			If connection IsNot Nothing Then
				'open recordset and return
				Dim rs As New ADODB.Recordset
				' A client-side static cursor is what makes RecordCount and AbsolutePosition
				' available for progress and array sizing.
				rs.CursorLocation = ADODB.CursorLocationEnum.adUseClient
				rs.Open(sqlStatement, connection, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockReadOnly, ADODB.CommandTypeEnum.adCmdText)
				rs.MoveFirst()
				Return rs
			End If
		Catch ex As Exception
			Return Nothing
		End Try
	End Function

	Private Function GetConnection(ByVal database As DatabaseEnum) As ADODB.Connection
		' A custom database uses a single connection for every table and ignores the database
		' argument. System data is split: Aceit serves inflation, and Ace serves CER, WBS,
		' parameter and definition tables. Connections open on first use and stay open until
		' Dispose.
		If mIsSystem Then
			If database = DatabaseEnum.Ace Then
				If mAceConnection Is Nothing Then
					mAceConnection = OpenConnection(GetConnectionPath(mPath, AceDatabase, AceWriteFile))
				End If
				Return mAceConnection
			ElseIf database = DatabaseEnum.Aceit Then
				If mAceitConnection Is Nothing Then
					mAceitConnection = OpenConnection(GetConnectionPath(mPath, AceitDatabase, AceitWriteFile))
				End If
				Return mAceitConnection
			End If
		Else
			If mCustomDbConnection Is Nothing Then
				mCustomDbConnection = OpenConnection(GetConnectionPath(mPath, CustomDatabase, SharedCustomDatabase))
			End If
			Return mCustomDbConnection
		End If
	End Function

	Private Function OpenConnection(ByVal fullName As String) As ADODB.Connection
		Dim conn As New ADODB.Connection
		' The "TRI ODBC" data source must exist on the machine. An unopened connection throws
		' instead of returning Nothing.
		conn.Open(String.Format("DSN={0}; DATABASE={1};", DataSourceName, fullName))
		If conn.State <> ADODB.ObjectStateEnum.adStateOpen Then
			Throw New Exception(String.Format("Failed to establish a connection to the database '{0}'.", fullName))
		End If
		Return conn
	End Function

	Private Sub CloseConnection(ByRef connection As ADODB.Connection)
		' connection is ByRef, so the field itself is cleared. A second Dispose does nothing,
		' and a later GetConnection opens a new connection.
		If connection IsNot Nothing Then connection.Close() : connection = Nothing
	End Sub

	''' <summary>
	''' Check if path is a folder containing the database.  If so, try each of the filenames. Then
	''' check if path is path to the database filename. If all of these fail return Nothing.
	''' WARNING! The path may contain a file.
	''' </summary>
	Private Function GetConnectionPath(ByVal path As String, ByVal ParamArray fileNames() As String) As String
		Dim name As String
		' In a folder, the first existing file in fileNames order wins, so ace.db is used
		' before ace.wrt and custom.db before sharecus.db. If none exists the result is
		' Nothing. A non-folder path is returned unchanged.
		If Directory.Exists(path) Then
			If fileNames IsNot Nothing AndAlso fileNames.Length > 0 Then
				Dim fullName As String
				For Each name In fileNames
					fullName = Files.JoinNameAndPath(path, name)
					If File.Exists(fullName) Then Return fullName
				Next
			End If
		Else
			Return path
		End If
	End Function

	Private Function BuildSelectStatement(ByVal [select] As String, ByVal from As String, ByVal ParamArray where() As String) As String
		If where IsNot Nothing AndAlso where.Length > 0 Then
			' For example, "CER.*", "CERLIB, CER" and two conditions give "SELECT CER.* FROM
			' CERLIB, CER WHERE c1 AND c2".
			Return String.Format("SELECT {0} FROM {1} WHERE {2}", [select], from, String.Join(" AND ", where))    'where has multiple conditions
		Else
			Return String.Format("SELECT {0} FROM {1}", [select], from)
		End If
	End Function

	Private Function FormFromClause(ByVal ParamArray tables() As String) As String
		Return String.Join(", ", tables)
	End Function

	Private Function FormSelectAllClause() As String
		Return String.Format("*")
	End Function
	Private Function FormSelectAllClause(ByVal item As String) As String
		Return String.Format("{0}.*", item)
	End Function

	Private Function FormFilterClause(ByVal field As String, ByVal ParamArray values() As String) As String
		Dim conds(values.Length - 1) As String
		For i As Integer = 0 To values.Length - 1
			' For example, field CERLIB.descriptio with values A and B'C gives
			' "CERLIB.descriptio = 'A' OR CERLIB.descriptio = 'B''C'".
			conds(i) = String.Format("{0} = '{1}'", field, EscapeSqlText(values(i)))
		Next
		Return String.Join(" OR ", conds)
	End Function

	''' <summary>
	''' Double any single quotes so the value can be placed inside a quoted SQL literal
	''' </summary>
	Private Function EscapeSqlText(ByVal value As String) As String
		' Nothing is returned as Nothing, and String.Format then renders it as an empty
		' literal ''.
		If value Is Nothing Then Return value
		Return value.Replace("'", "''")
	End Function

	''' <summary>
	''' Stable insertion sort over three parallel arrays, keyed on the CER ids. The CER and
	''' indent arrays are moved in step with the ids, so index i still describes one row after
	''' sorting.
	''' </summary>
	Private Sub SortCers(ByRef CersArray() As CerBase, ByVal CerIdsArray() As String, ByVal IndentationArray() As Integer, ByVal Comparer As IComparer)
		Dim j As Integer
		For i As Integer = 1 To CerIdsArray.Length - 1
			'create a slot for the item
			Dim Item(2) As Object
			Item(0) = CersArray(i)
			Item(1) = CerIdsArray(i)
			Item(2) = IndentationArray(i)
			For j = i - 1 To 0 Step -1
				' Stops at the first earlier id that is less than or equal to the item. Equal
				' ids therefore keep the order they were read in.
				If Comparer.Compare(CerIdsArray(j), Item(1)) <= 0 Then Exit For
				'shift the old item up
				CerIdsArray(j + 1) = CerIdsArray(j)
				CersArray(j + 1) = CersArray(j)
				IndentationArray(j + 1) = IndentationArray(j)
			Next
			'place the old item in the slot it belongs to
			CersArray(j + 1) = CType(Item(0), CerBase)
			CerIdsArray(j + 1) = CType(Item(1), String)
			IndentationArray(j + 1) = CType(Item(2), Integer)
		Next
	End Sub

	''' <summary>
	''' Count the number of spaces at the beginning of the description
	''' </summary>
	Private Function CountLeadingSpaces(ByVal description As String) As Integer
		' Nothing or empty gives 0. For example, "   Engine" gives 3.
		If description IsNot Nothing AndAlso description.Length > 0 Then
			Dim trimmedLeading As String = description.TrimStart(CType(" ", Char))
			Return description.Length - trimmedLeading.Length
		End If
	End Function
#End Region

#Region " Progress Access "
	Private Enum ProgressEventEnum
		Master
		Outer
		Inner
	End Enum
	Private Sub InitiateProgress(ByVal [event] As ProgressEventEnum)
		Me.RaiseProgressEvent([event], New ProgressEventArgs(ProgressStateEnum.Initiation))
	End Sub
	Private Sub InitiateProgress(ByVal [event] As ProgressEventEnum, ByVal message As String)
		Me.RaiseProgressEvent([event], New ProgressEventArgs(ProgressStateEnum.Initiation, message))
	End Sub
	Private Sub FinishProgress(ByVal [event] As ProgressEventEnum)
		Me.RaiseProgressEvent([event], New ProgressEventArgs(ProgressStateEnum.Completion))
	End Sub
	Private Sub FinishProgress(ByVal [event] As ProgressEventEnum, ByVal message As String)
		Me.RaiseProgressEvent([event], New ProgressEventArgs(ProgressStateEnum.Completion, message))
	End Sub
	Private Sub SetProgression(ByVal [event] As ProgressEventEnum, ByVal total As Integer, ByVal processed As Integer)
		Me.RaiseProgressEvent([event], New ProgressEventArgs(ProgressStateEnum.Progression, total, processed))
	End Sub
	Private Sub SetProgression(ByVal [event] As ProgressEventEnum, ByVal message As String, ByVal total As Integer, ByVal processed As Integer)
		Me.RaiseProgressEvent([event], New ProgressEventArgs(ProgressStateEnum.Progression, message, total, processed))
	End Sub
	Private Sub SetProgressStatus(ByVal [event] As ProgressEventEnum, ByVal message As String)
		Me.RaiseProgressEvent([event], New ProgressEventArgs(ProgressStateEnum.Status, message))
	End Sub
	Private Function RaiseProgressEvent(ByVal [event] As ProgressEventEnum, ByVal e As ProgressEventArgs) As Boolean
		If [event] = ProgressEventEnum.Inner Then
			RaiseEvent InnerProgress(Me, e)
		ElseIf [event] = ProgressEventEnum.Outer Then
			RaiseEvent OuterProgress(Me, e)
		ElseIf [event] = ProgressEventEnum.Master Then
			RaiseEvent MasterProgress(Me, e)
		End If
		' A handler cancels by setting e.Cancel. This throws out of whatever read is in
		' progress, and the surrounding Finally blocks close their recordsets.
		If e.Cancel Then Throw New Exception
	End Function
#End Region

#Region " DBA "
	''' <summary>
	''' Each enum member is used in two ways. Its integer value is a column position, passed to
	''' Fields(...). Its name is used in SQL text or as a field name. Reordering or renaming
	''' members changes which column is read and what SQL is built.
	''' </summary>
	Private Class DBA

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum CER As Integer
			''' <summary>
			''' CER rows come from "CER.*", so the member order here must match the CER table's
			''' column order.
			''' </summary>
			cerid
			crlibid
			cersubject
			defid
			descriptio
			equation
			fy
			phases
			refcost
			units
			status
			fee
			ga
			overhead
			lrnslope
			rateslope
			theory
			pctspent
			pcttime
			peakness
			riskform
			lowintr
			highintr
			vsimlow
			vsimhigh
			simlow
			simhigh
			sdifflow
			sdiffhigh
			difflow
			diffhigh
		End Enum

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum CERLIB As Integer
			cerlibid
			descriptio
			definition
		End Enum

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum INFTABLE As Integer
			inftableid
			descriptio
			yeartype
			fystartmon
			asofdate
		End Enum

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum APPROP As Integer
			appid
			term
			descriptio
			agency
			baseyear
			currency
			phase
			revisionda
			sourcecode
			sourcedesc
			inftableid
		End Enum

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum INDICES As Integer
			year
			raw
			weighted
			appid
			inftableid
		End Enum

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum WBS As Integer
			wbsid
			descriptio
			definition
		End Enum

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum WBSITEMS As Integer
			''' <summary>
			''' Member order here is the column order of the WBSITEMS table, which ReadExpansion
			''' reads by position.
			''' </summary>
			uniqueid
			itemname
			parentid
			expansioni
			phase
			wbsnumber
			cesnumber
			approp
			cersubject
			defid
			wbsorder
			editwbs
			execcodes
		End Enum

		''' <summary>
		''' Field indices
		''' </summary>
		Public Enum PHASE As Integer
			phasecode
			descriptio
		End Enum

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum PARAM As Integer
			varname
			defid
			descriptio
			fy
			units
			fee
			ga
			overhead
			lrnslope
			theory
			refcost
			rateslope
			pctspent
			pcttime
			peakness
		End Enum

		''' <summary>
		''' Field names
		''' </summary>
		Public Enum WBSSUBJ As Integer
			subjectkwd
			descriptio
		End Enum

		''' <summary>
		''' Table names
		''' </summary>
		Public Enum TABLES As Integer
			''' <summary>
			''' Members are written into SQL through ToString, so each name must equal a real
			''' table name. CERDEF and WBSDEF are definition tables, read by defid, with the
			''' content in their second column.
			''' </summary>
			APPROP
			INDICES
			INFTABLE
			WBS
			CERLIB
			WBSSUBJ
			PHASE
			WBSITEMS
			PARAM
			CER
			CERDEF
			WBSDEF
		End Enum

	End Class
#End Region

End Class
