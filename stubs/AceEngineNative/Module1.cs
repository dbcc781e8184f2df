// Stand-in for the native ACE calculation engine (not to be had here): the engine's functions
// that the wrappers call (the native module, Module1), working on the model in Engine.cs.
using System;
using System.Collections.Generic;
using System.Linq;
using MathNet.Numerics.Statistics;

/// <summary>
/// Static functions that act on wrapper structs by resolving each struct's long handle through
/// Native.Get to a managed object (EngineModel, EngineRow, a double[] of draws or a list) and
/// changing or reading that object in place. Lookups that return a struct allocate a fresh one with
/// Native.Alloc around a new handle from Native.Put, or give null when the index or case is not
/// found. The row edits check their ranges first and return false without touching the list when a
/// check fails. The risk statistics sort a copy of the draws again on every call, and their phase
/// and return-type arguments are not read.
/// </summary>
public static unsafe class Module1
{
    // Rows of a model.
    public static void ayt(TItemManager* items) { items->Model.Rows.Clear(); }

    /// <summary>Indents rows by delta; false when a row is out of range or would go below level 0.</summary>
    public static bool ayu(TItemManager* items, int first, int count, int delta)
    {
        List<EngineRow> rows = items->Model.Rows;
        if (first < 0 || count < 0 || first + count > rows.Count || rows.Skip(first).Take(count).Any(r => r.Indent + delta < 0)) return false;
        foreach (EngineRow row in rows.Skip(first).Take(count)) row.Indent += delta;
        return true;
    }

    /// <summary>Moves rows first..first+count-1 before the row now at insertion (the end when it is the count).</summary>
    public static bool ayv(TItemManager* items, int first, int count, int insertion, int flags)
    {
        List<EngineRow> rows = items->Model.Rows;
        if (first < 0 || count < 1 || first + count > rows.Count || insertion < 0 || insertion > rows.Count || (insertion > first && insertion < first + count)) return false;
        List<EngineRow> moved = rows.GetRange(first, count);
        rows.RemoveRange(first, count);
        rows.InsertRange(insertion > first ? insertion - count : insertion, moved);
        return true;
    }

    public static bool ayw(TItemManager* items, int first, int count)
    {
        List<EngineRow> rows = items->Model.Rows;
        if (first < 0 || count < 0 || first + count > rows.Count) return false;
        rows.RemoveRange(first, count);
        return true;
    }

    public static bool ayx(TItemManager* items, int insertion, int count)
    {
        List<EngineRow> rows = items->Model.Rows;
        if (insertion < 0 || insertion > rows.Count || count < 0) return false;
        rows.InsertRange(insertion, Enumerable.Range(0, count).Select(i => new EngineRow()));
        return true;
    }

    public static TItem* azf(TItemManager* items, int index)
    {
        EngineModel model = items->Model;
        if (index < 0 || index >= model.Rows.Count) return null;
        return Native.Alloc(new TItem { Handle = Native.Put(model.Rows[index]), ModelHandle = items->Handle });
    }

    // Results of a model.
    public static void azj(TResultsManager* results) { Native.Get<EngineModel>(results->Handle).Results.Clear(); }

    public static TCaseResults* azk(TResultsManager* results, int caseId)
    {
        EngineModel model = Native.Get<EngineModel>(results->Handle);
        if (!model.Results.Any(r => r.CaseId == caseId)) return null;
        return Native.Alloc(new TCaseResults { Handle = Native.Put(new EngineCaseResults { Model = model, CaseId = caseId }) });
    }

    public static TResults* azm(TResultsManager* results) { return TResults.Of(Native.Get<EngineModel>(results->Handle).Results.LastOrDefault()); }

    // Cases.
    public static sbyte* GetCaseTitle(TCase* c) { return c->Case.AnsiTitle; }
    public static sbyte* GetCaseDescription(TCase* c) { return c->Case.AnsiDescription; }
    public static void RemoveCase(TCaseManager* cases, int caseId) { cases->Model.Cases.RemoveAll(c => c.Id == caseId); }
    public static void DeleteEntry(TCase.TEntry* entry, uint flags) { if ((flags & 1) != 0) Native.delete(entry); }

    // Risk statistics of a row's draws.
    private static double[] Draws(TRiskRow* stats) { return Native.Get<double[]>(stats->Handle); }
    private static double[] Sorted(TRiskRow* stats) { return Draws(stats).OrderBy(d => d).ToArray(); }
    public static double GetRiskDraw(TRiskRow* stats, int iteration, int phase) { return Draws(stats)[iteration]; }
    public static double GetRiskOutputDraw(TRiskRow* stats, int iteration, int phase) { return Draws(stats)[iteration]; }
    public static double GetRiskSortedDraw(TRiskRow* stats, int rank, int phase) { return Sorted(stats)[rank]; }
    public static int GetRiskRankOrder(TRiskRow* stats, int iteration) { return Array.IndexOf(Sorted(stats), Draws(stats)[iteration]); }

    /// <summary>The cost at a confidence given in percent: the smallest draw with at least that share at or below it.</summary>
    public static double GetRiskCost(TRiskRow* stats, double percent, TRiskRow.TReturnType type)
    {
        double[] sorted = Sorted(stats);
        int index = (int)Math.Ceiling(percent / 100.0 * sorted.Length - 1e-9) - 1;
        return sorted[Math.Max(0, Math.Min(sorted.Length - 1, index))];
    }

    /// <summary>The share of draws at or below the cost (within the tolerance).</summary>
    public static double GetRiskConfidence(TRiskRow* stats, double cost, TRiskRow.TReturnType type, double tolerance)
    {
        double[] draws = Draws(stats);
        return draws.Count(d => d <= cost + tolerance) / (double)draws.Length;
    }

    public static double GetRiskStdDeviation(TRiskRow* stats, TRiskRow.TReturnType type) { return Draws(stats).StandardDeviation(); }
    public static bool IsRiskPointDistribution(TRiskRow* stats) { double[] d = Draws(stats); return d.Max() - d.Min() < 1e-12; }

    // Errors.
    public static void SortErrors(TErrorList* errors, TError.TSortOrder order, bool ascending) { SortErrors(errors, order, ascending, order, ascending); }

    public static void SortErrors(TErrorList* errors, TError.TSortOrder first, bool firstAscending, TError.TSortOrder second, bool secondAscending)
    {
        List<IntPtr> list = Native.Get<EngineModel>(errors->Handle).Errors;
        List<IntPtr> sorted = list.OrderBy(e => Key((TError*)e, first), Comparer<IComparable>.Create((a, b) => (firstAscending ? 1 : -1) * a.CompareTo(b)))
            .ThenBy(e => Key((TError*)e, second), Comparer<IComparable>.Create((a, b) => (secondAscending ? 1 : -1) * a.CompareTo(b))).ToList();
        list.Clear();
        list.AddRange(sorted);
    }

    private static IComparable Key(TError* e, TError.TSortOrder order)
    {
        switch (order)
        {
            case TError.TSortOrder.BySeverity: return e->Severity;
            case TError.TSortOrder.ByRow: return e->Row;
            case TError.TSortOrder.ByErrorCode: return e->Code;
            default: return e->Text;
        }
    }

    // Model properties and configurations.
    private static EngineModel Model(TModelProperties* p) { return Native.Get<EngineModel>(p->Handle); }
    public static void SetFirstYear(TModelProperties* p, int year) { Model(p).FirstYear = year; }
    public static void SetLastYear(TModelProperties* p, int year) { Model(p).LastYear = year; }
    public static void SetDefaultCaseID(TModelProperties* p, int id) { Model(p).DefaultCaseId = id; }
    public static void SetBaselineCaseID(TModelProperties* p, int id) { Model(p).BaselineCaseId = id; }
    public static void SetSearchMode(TModelProperties* p, TICEInflator.TSearchMode mode) { Model(p).SearchByTerm = mode == TICEInflator.TSearchMode.SearchByTerm; }
    public static bool HasConfiguration(TConfigManager* configs, int id) { return id >= 0 && id < Native.Get<List<IntPtr>>(configs->Handle).Count; }
    public static void ResetCaivOptions(TIceCaivOptions* options) { options->Years = 0; }
    public static void SetCaivYears(TIceCaivOptions* options, int years) { options->Years = years; }
    public static bool IsColumnValid(TColumn* column) { return column != null && column->Handle != 0; }
    public static void bcu(TSessionFormat* format, bool value) { format->IsUsingEuropeanNotation = value; }
    public static void bcv(TSessionFormat* format, bool value) { format->HasRiskConfidence = value; }

    // Risk specifications: a cumulative distribution of (confidence, value) points.
    private static List<double[]> Cdf(TRiskCDFSpec* spec)
    {
        if (spec->Handle == 0) spec->Handle = Native.Put(new List<double[]>());
        return Native.Get<List<double[]>>(spec->Handle);
    }

    public static void SetCDFSize(TRiskCDFSpec* spec, int size)
    {
        List<double[]> cdf = Cdf(spec);
        while (cdf.Count > size) cdf.RemoveAt(cdf.Count - 1);
        while (cdf.Count < size) cdf.Add(new double[2]);
    }

    public static void SetCDFPoint(TRiskCDFSpec* spec, int index, double confidence, double value) { Cdf(spec)[index] = new[] { confidence, value }; }
    public static double[] GetCDFPoint(TRiskCDFSpec* spec, int index) { return Cdf(spec)[index]; }
    public static void ResetRiskSpecification(TRiskCDFSpec* spec) { Cdf(spec).Clear(); spec->NonDefault = false; }
    public static bool HasNonDefaultRiskParameter(TRiskSpecification* spec) { return spec->NonDefault; }
    public static void SetRiskParameter(TRiskSpecification* spec, TRiskParameter.TKindOf kind, TRiskParameter.TPreset preset, long value) { spec->NonDefault = preset == TRiskParameter.TPreset.DiscreteRange; }
    public static void ags(TRiskSpecList* list) { RiskSpecs(list).Clear(); }

    /// <summary>The specifications of a list: its first word is the handle of a List of TRiskCDFSpec*.</summary>
    internal static List<IntPtr> RiskSpecs(TRiskSpecList* list)
    {
        if (*(long*)list == 0) *(long*)list = Native.Put(new List<IntPtr>());
        return Native.Get<List<IntPtr>>(*(long*)list);
    }

    internal static double[] SampleRisk(string spec, int count, int seed) { return EngineModel.Sample(spec, count, seed); }

    // Buffers and copies.
    public static void CopyVariableItems(NativeVariableItem* target, NativeVariableItem* source) { *(TTokenList*)target = *(TTokenList*)source; }
    internal static void amw(std.NativeBuffer* self, std.NativeBuffer* other) { *self = *other; }
    internal static void ajz(std.NativeBuffer* self) { }
    internal static void ReleaseBlock(std.NativeBlock* block, bool free, ulong size) { if (free) Native.delete(block); }
}
