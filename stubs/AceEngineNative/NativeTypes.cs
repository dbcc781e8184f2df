// Stand-in for the native ACE calculation engine (not to be had here): its struct types, as the
// wrappers name them. Each holds a handle to the managed object in Engine.cs (a long at offset 0,
// where the wrappers test a zero first word as "stale"), or the data the wrappers read at offset 0.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

// Handles that the wrapper bases keep (lists for the iterators, or plain references).
public struct PointPair { public long Handle; }
/// <summary>
/// Structs that each keep a long at offset 0, mostly a handle that Native.Get turns into a managed
/// object: an EngineModel, EngineRow, EngineCase, results, a list, a string or an array of draws.
/// TItemManager copies its own handle into the case, results, variable, error and property managers
/// it hands out, so all of them read and change one EngineModel. Accessors such as At, Results or
/// Token allocate a new struct with Native.Alloc on each call rather than returning a shared one.
/// Several learning and shared-item queries on TVariableWeb return fixed false, -1 or null. Column
/// queries read only the first entry of the column's data array.
/// </summary>
public struct AxisKey { public long Handle; }
public struct BlockDescriptor { public long Handle; }
public struct BoundsEntry { public long Handle; }
public struct BindingGroup { public long Handle; }
public struct BoxOffset { public long Handle; }
public struct BlobToken { public long Handle; }
public struct CursorUnit { public long Handle; }
public struct CaptionValue { public long Handle; }
public struct CellRef { public long Handle; }
public struct DataCarrier { public long Handle; }
public struct EmitMark { public long Handle; }
public struct DockSlot { public long Handle; }
public struct QueryRecord { public long Handle; }
public struct DbBucket { public long Handle; }
public struct DateDescriptor { public long Handle; }
public struct EntryEdge { public long Handle; }
public struct EventOrigin { public long Handle; }
public struct DeltaCursor { public long Handle; }
public struct ResultsHandle { public long Handle; }
public struct RiskSpecHandle { public long Handle; }
public struct SessionFormatHandle { public long Handle; }
public struct ElementLink { public long Handle; }
public struct ClipTarget { public long Handle; }
public unsafe struct RowRef
{
    public long Handle, Pad;
    public static RowRef* Copy(RowRef* self, RowRef* other) { *self = *other; return self; }
    internal int Count() { return Native.Get<List<int>>(Handle).Count; }
    internal int RowAt(int index) { return Native.Get<List<int>>(Handle)[index]; }
}
public unsafe struct CycleYield
{
    public long Handle, Pad;
    public static CycleYield* Copy(CycleYield* self, CycleYield* other) { *self = *other; return self; }
    internal int Count() { return Native.Get<List<IntPtr>>(Handle).Count; }
    internal EQ_TOKEN* At(int index) { return (EQ_TOKEN*)Native.Get<List<IntPtr>>(Handle)[index]; }
}
public unsafe struct EnumNode
{
    public long Handle;
    public EnumNode* operator_AS(EnumNode* other) { this = *other; fixed (EnumNode* p = &this) return p; }
}

// Iterator positions.
public struct ItemIterator { public long Handle; } // the TItemManager it walks
public struct NativeConfigIterator { public struct iterator { public int Index; } }
public struct RiskSpecNative { public struct iterator { public int Index; } }
public struct NativeVariableItem { public struct const_iterator { public int Index; } }
namespace std
{
    public struct NativeErrorItem { public int Index; }
    public struct NativeCaseId { public int Index; }
    public struct NativeReference { public int Index; }
}

/// <summary>The model's rows (an EngineModel).</summary>
public unsafe struct TItemManager
{
    public long Handle;
    internal EngineModel Model { get { return Native.Get<EngineModel>(Handle); } }
    internal static TItemManager* Create() { return Native.Alloc(new TItemManager { Handle = Native.Put(new EngineModel()) }); }
    internal int Count() { return Model.Rows.Count; }
    internal bool Calculate(int caseId) { return Model.Calculate(caseId); }
    internal TCaseManager* Cases() { return Native.Alloc(new TCaseManager { Handle = Handle }); }
    internal TResultsManager* Results() { return Native.Alloc(new TResultsManager { Handle = Handle }); }
    internal TVariableWeb* Variables() { return Native.Alloc(new TVariableWeb { Handle = Handle }); }
    internal TErrorList* Errors() { return Native.Alloc(new TErrorList { Handle = Handle }); }
    internal TModelProperties* Properties() { return Native.Alloc(new TModelProperties { Handle = Handle }); }

    /// <summary>Hands the engine the inflation callbacks (function pointers of InflateDelegate's delegates).</summary>
    internal void SetInflator(IntPtr hasCode, IntPtr hasTerm, IntPtr inflateCode, IntPtr inflateTerm)
    {
        EngineModel m = Model;
        m.HasCode = hasCode; m.HasTerm = hasTerm; m.InflateCode = inflateCode; m.InflateTerm = inflateTerm;
    }
}

/// <summary>One row.</summary>
public unsafe struct TItem
{
    public long Handle;
    internal EngineRow Row { get { return Native.Get<EngineRow>(Handle); } }
    internal EngineModel Model { get { return Native.Get<EngineModel>(ModelHandle); } }
    public long ModelHandle;
    internal int Index { get { return Model.Rows.IndexOf(Row); } }
    public int GetInheritedAttributeRow(int AttrID) { return Model.InheritedRow(Index, AttrID); }
    internal string GetAttribute(int AttrID) { return Row.Attr(AttrID); }
    internal void SetAttribute(int AttrID, string value) { if (value == null) Row.Attributes.Remove(AttrID); else Row.Attributes[AttrID] = value; }
}

public unsafe struct TColumn
{
    public long Handle;
    public enum TContent { Normal = 0, Cost = 1, Comment = 2, Date = 3, NoSum = 4, NoSumCost = 5, Generic = 11, Category = 12, FYInput = 13, CaseCol = 14, Any = 99 }
    internal KeyValuePair<string, TContent>[] Data { get { return Native.Get<KeyValuePair<string, TContent>[]>(Handle); } }
    public static TContent TColumn_ToContent(TContent content, int year) { return content; }
    public sbyte* TColumn_GetTitle() { return Native.Ansi(Data[0].Key); }
    public void TColumn_SetContent(TContent content) { Data[0] = new KeyValuePair<string, TContent>(Data[0].Key, content); }
    public bool TColumn_IsNonCost() { return Data[0].Value != TContent.Cost && Data[0].Value != TContent.NoSumCost; }
    public bool TColumn_IsFEC() { return Data[0].Value == TContent.FYInput; }
    public bool TColumn_IsDEC() { return Data[0].Value == TContent.CaseCol; }
}

public unsafe struct TColumnManager
{
    public long Handle; // a List<TColumn*> (as IntPtr)
    public struct iterator { public int Index; }
    internal List<IntPtr> Columns { get { return Native.Get<List<IntPtr>>(Handle); } }
    internal int Count() { return Columns.Count; }
    public TColumn* TColumnManager_RefColumn(int id) { return id >= 0 && id < Columns.Count ? (TColumn*)Columns[id] : null; }
    public void TColumnManager_DeleteColumn(int id, bool keepData) { if (id >= 0 && id < Columns.Count) Columns[id] = IntPtr.Zero; }
}

public unsafe struct TSectionArray
{
    public long Handle; // a List<Section>
    internal List<WeldeMex.Aceit.AceEngine.Section> List { get { return Native.Get<List<WeldeMex.Aceit.AceEngine.Section>>(Handle); } }
    public TSectionArray* operator_AS_TWO(TSectionArray* other)
    {
        Handle = Native.Put(new List<WeldeMex.Aceit.AceEngine.Section>(Native.Get<List<WeldeMex.Aceit.AceEngine.Section>>(other->Handle)));
        fixed (TSectionArray* p = &this) return p;
    }
}

/// <summary>A case: its title, description and input entries (an EngineCase).</summary>
public unsafe struct TCase
{
    public long Handle;
    internal EngineCase Case { get { return Native.Get<EngineCase>(Handle); } }
    public struct iterator { public int Index; }

    public struct TEntry
    {
        /// <summary>The column of an entry that holds a row's total rather than one year's value.</summary>
        public const int TOTAL_ENTRY = -1;
        public int Row, Column, Type;
        public double Value;
        public static TEntry* Copy(TEntry* self, TEntry* other) { *self = *other; return self; }
        public static TEntry* Copy(TEntry* self) { *self = new TEntry { Row = -1, Column = TOTAL_ENTRY }; return self; }
    }

    internal void Add(TEntry* entry) { Case.Entries.Add(*entry); }
    internal TEntry* At(int index) { return Native.Alloc(Case.Entries[index]); }
    internal int Count() { return Case.Entries.Count; }
    internal int Id() { return Case.Id; }
}

/// <summary>The model's cases.</summary>
public unsafe struct TCaseManager
{
    public long Handle;
    internal EngineModel Model { get { return Native.Get<EngineModel>(Handle); } }
    public struct TOrderedCaseList { public long Handle; }

    internal TCase* Add(string title, string description)
    {
        EngineCase c = new EngineCase { Id = Model.NextCaseId++, Title = title, Description = description };
        c.AnsiTitle = Native.Ansi(title);
        c.AnsiDescription = Native.Ansi(description);
        Model.Cases.Add(c);
        return At(Model.Cases.Count - 1);
    }

    internal TCase* At(int index) { return Native.Alloc(new TCase { Handle = Native.Put(Model.Cases[index]) }); }
    internal int Count() { return Model.Cases.Count; }
}

/// <summary>An error: code, row, severity and message (read at offset 0 as the error code).</summary>
public unsafe struct TError
{
    public int Code, Row, Severity, Pad;
    public long Message;
    public enum TSortOrder { BySeverity = 1, ByRow = 2, ByErrorCode = 3, ByMessage = 4 }
    public static TError* Copy(TError* self, TError* other) { *self = *other; return self; }
    internal string Text { get { return Native.Get<string>(Message); } }
}

/// <summary>The errors of the model's last calculation (the EngineModel).</summary>
public unsafe struct TErrorList
{
    public long Handle;
    internal int Count() { return Native.Get<EngineModel>(Handle).Errors.Count; }
    internal TError* At(int index) { return (TError*)Native.Get<EngineModel>(Handle).Errors[index]; }
}

/// <summary>All results of a model (the EngineModel).</summary>
public unsafe struct TResultsManager
{
    public long Handle;
    public struct iterator { public int Index; }
    internal List<EngineResults> List { get { return Native.Get<EngineModel>(Handle).Results; } }
    internal int Count() { return List.Count; }
    internal TResults* At(int index) { return index >= 0 && index < Count() ? TResults.Of(List[index]) : null; }
}

/// <summary>The results of one case (an EngineCaseResults).</summary>
public unsafe struct TCaseResults
{
    public long Handle;
    public struct iterator { public int Index; }
    internal EngineCaseResults Results { get { return Native.Get<EngineCaseResults>(Handle); } }
    public void Clear() { EngineCaseResults c = Results; c.Model.Results.RemoveAll(r => r.CaseId == c.CaseId); }
    internal int Count() { return Results.List.Count; }
    internal TResults* At(int index) { return index >= 0 && index < Count() ? TResults.Of(Results.List[index]) : null; }
}

/// <summary>One calculation's results (an EngineResults).</summary>
public unsafe struct TResults
{
    public long Handle;
    internal EngineResults Results { get { return Native.Get<EngineResults>(Handle); } }
    internal static TResults* Of(EngineResults results) { return results == null ? null : Native.Alloc(new TResults { Handle = Native.Put(results) }); }
    public bool TResults_HasRiskStats() { return Results.Draws != null; }
    public TResults* TResults_GetBY(bool isWithRiskOK, bool cache) { return Of(Results.Model.ToBaseYear(Results, isWithRiskOK)); }
    internal double GetValue(int row) { return Results.Values[row]; }
    internal TRiskRow* GetRiskRow(int row)
    {
        double[] draws = Results.Draws == null ? null : Results.Draws[row];
        return draws == null ? null : Native.Alloc(new TRiskRow { Handle = Native.Put(draws) });
    }
}

/// <summary>A row's risk draws, one per iteration (a double[]).</summary>
public struct TRiskRow
{
    public long Handle;
    public enum TReturnType { ReturnCost, ReturnConfidence }
}

/// <summary>The variables and references of a model's equations (the EngineModel).</summary>
public unsafe struct TVariableWeb
{
    public long Handle;
    internal EngineModel Model { get { return Native.Get<EngineModel>(Handle); } }

    public TVariableWeb* TVariableWeb_AS(TVariableWeb* other) { this = *other; fixed (TVariableWeb* p = &this) return p; }

    /// <summary>The variables that the row's equation names, or null when it has no equation.</summary>
    public TTokenList* GetDirectPredecessors(int Row)
    {
        if (Row < 0 || Row >= Model.Rows.Count || Model.Rows[Row].Attr(EngineModel.Equation) == null) return null;
        TVariableWeb web = this;
        List<IntPtr> tokens = EngineModel.Names(Model.Rows[Row].Attr(EngineModel.Equation)).Select(n => (IntPtr)web.Token(n)).ToList();
        return Native.Alloc(new TTokenList { Count = tokens.Count, Handle = Native.Put(tokens) });
    }

    /// <summary>The cells whose equations name the row's unique id, or null when none do.</summary>
    public EQ_TOKEN.TTokenRefList* GetAddressedSuccessors(int Row)
    {
        string name = Row >= 0 && Row < Model.Rows.Count ? Model.Rows[Row].Attr(EngineModel.UniqueID) : null;
        return name == null ? null : Successors(Model, name);
    }

    internal static EQ_TOKEN.TTokenRefList* Successors(EngineModel model, string name)
    {
        List<int> rows = Enumerable.Range(0, model.Rows.Count)
            .Where(r => EngineModel.Names(model.Rows[r].Attr(EngineModel.Equation)).Contains(name, StringComparer.OrdinalIgnoreCase)).ToList();
        return rows.Count == 0 ? null : Native.Alloc(new EQ_TOKEN.TTokenRefList { Handle = Native.Put(rows) });
    }

    internal EQ_TOKEN* Token(string name)
    {
        int row = Model.FindRow(name);
        return Native.Alloc(new EQ_TOKEN { Row = row, Column = -1, Name = Native.Put(name), Model = Handle });
    }

    /// <summary>The variable of a row's unique id, or null when no row has it.</summary>
    internal EQ_TOKEN* FindVariable(string name) { return Model.FindRow(name) < 0 ? null : Token(name); }

    public bool TVariableWeb_IsLearningRow(int Row) { return TVariableWeb_GetLearningProperties(Row) != null; }
    public bool TVariableWeb_IsSharedLearningRow(int Row) { return false; }
    public int TVariableWeb_FindMainSharedItem(int Row) { return -1; }
    public bool TVariableWeb_IsMainSharedItem(int Row) { return false; }
    public bool TVariableWeb_IsDepSharedItem(int Row) { return false; }
    public LC_INFO* TVariableWeb_GetLearningProperties(int Row) { return null; }
}

/// <summary>An equation's variable: the row it names, and its name.</summary>
public unsafe struct EQ_TOKEN
{
    public int Row, Column;
    public long Name, Model;
    public static EQ_TOKEN* Copy(EQ_TOKEN* self, EQ_TOKEN* other) { *self = *other; return self; }
    internal string Text { get { return Native.Get<string>(Name); } }
    internal TTokenRefList* References() { return TVariableWeb.Successors(Native.Get<EngineModel>(Model), Text); }

    /// <summary>A list of row references (a List&lt;int&gt;).</summary>
    public struct TTokenRefList { public long Handle; }
}

/// <summary>A list of variables; its count is read at offset 0.</summary>
public struct TTokenList
{
    public int Count, Pad;
    public long Handle; // a List<IntPtr> of EQ_TOKEN*
}

public unsafe struct LC_INFO
{
    public long Handle;
    public LC_INFO* operator_AS_TWO_INFO(LC_INFO* other) { this = *other; fixed (LC_INFO* p = &this) return p; }
}

public struct TConfiguration { public long Handle; }
public unsafe struct TConfigManager
{
    public long Handle; // a List<IntPtr> of TConfiguration*
    internal List<IntPtr> List { get { return Native.Get<List<IntPtr>>(Handle); } }
}
public struct TModelProperties { public long Handle; } // the EngineModel
public struct TICEInflator { public enum TSearchMode { SearchByCode = 1, SearchByTerm = 2 } }
public struct TIceCaivOptions { public int Years; }
public struct TRiskGroup { public long Handle; } // the group's name
public struct TSessionFormat { public bool HasRiskConfidence, IsUsingEuropeanNotation; }

public unsafe struct TSmartRowFormat
{
    public int Units, Precision, ConstYear;
    public bool Separator, Decimal;
    public int TSmartRowFormat_GetUnits() { return Units; }
    public bool TSmartRowFormat_HasSeparator() { return Separator; }
    public bool TSmartRowFormat_HasDecimal() { return Decimal; }
    public int TSmartRowFormat_GetPrecision() { return Precision; }
    public int TSmartRowFormat_GetConstYear() { return ConstYear; }
}

/// <summary>A risk specification's cumulative distribution (a List&lt;double[]&gt; of confidence, value).</summary>
public struct TRiskCDFSpec { public long Handle; public bool NonDefault; }
public struct TRiskSpecification { public long Handle; public bool NonDefault; }
public struct TRiskParameter
{
    public enum TKindOf { ReadOnly }
    public enum TPreset { ContinuousRange, DiscreteRange }
}

public unsafe struct TConfigFunctionList
{
    public enum TConfigFunction { }
    private static readonly string[] s_Names = { "Unknown", "BaseYear", "Units", "UnitFactor", "Currency", "RiskIter", "RiskConf", "RiskAlloc", "RiskActGroup",
        "FYFirst", "FYLast", "SystemInf", "CustomInf", "CalcTime", "CalcDate", "", "", "SessionName", "SessionPath", "SessionTime", "SessionDate", "Case",
        "PVProjectYear", "PVPeriodOfAnalysis", "PVDiscountRate", "PVDiscountMethod" };
    private static readonly string[] s_Descriptions = { "Unknown function", "Base year", "Units", "Unit factor", "Currency", "Risk iterations", "Risk confidence",
        "Risk allocation", "Risk activation group", "First fiscal year", "Last fiscal year", "System inflation", "Custom inflation", "Calculation time",
        "Calculation date", "", "", "Session name", "Session path", "Session time", "Session date", "Case", "Present value project year",
        "Present value period of analysis", "Present value discount rate", "Present value discount method" };
    private static string At(string[] list, TConfigFunction f) { int i = (int)f; return i >= 0 && i < list.Length ? list[i] : list[0]; }
    public static sbyte* TConfigFunction_GetName(TConfigFunction f) { return Native.Ansi(At(s_Names, f)); }
    public static sbyte* TConfigFunction_GetDescription(TConfigFunction f) { return Native.Ansi(At(s_Descriptions, f)); }
}
