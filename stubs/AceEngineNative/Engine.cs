// Stand-in for the native ACE calculation engine (not to be had here): the managed model behind
// the native structs. It holds rows, cases, results and errors in memory and computes a case's
// results from the values put in: a row takes its case input, else its equation over other rows'
// unique ids, else the sum of the rows indented below it; rows with a risk form are sampled by
// Latin hypercube (MathNet.Numerics), and base-year results are inflated through the delegates
// that InflateDelegate hands in. Compiled into WeldeMex.Aceit.AceEngine, as the native engine
// was linked into that assembly.
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using MathNet.Numerics.Distributions;

/// <summary>The engine's heap: native memory, and handles to the managed objects behind it.</summary>
public static unsafe class Native
{
    private static readonly List<object> s_Objects = new List<object> { null };
    private static readonly Dictionary<object, long> s_Handles = new Dictionary<object, long>();

    /// <summary>
    /// This zeroes every byte it allocates, unlike C++ operator new, which leaves the contents of
    /// new memory unspecified.
    /// </summary>
    public static void* @new(uint size)
    {
        byte* p = (byte*)Marshal.AllocHGlobal((int)size).ToPointer();
        for (uint i = 0; i < size; i++) p[i] = 0;
        return p;
    }

    public static void delete(void* p)
    {
        if (p != null) Marshal.FreeHGlobal((IntPtr)p);
    }

    internal static long Put(object o)
    {
        long h;
        if (!s_Handles.TryGetValue(o, out h)) { s_Objects.Add(o); h = s_Objects.Count - 1; s_Handles.Add(o, h); }
        return h;
    }

    internal static T Get<T>(long handle) where T : class { return (T)s_Objects[(int)handle]; }

    internal static T* Alloc<T>(T value) where T : unmanaged
    {
        T* p = (T*)@new((uint)sizeof(T));
        *p = value;
        return p;
    }

    internal static sbyte* Ansi(string s) { return (sbyte*)Marshal.StringToHGlobalAnsi(s ?? "").ToPointer(); }
}

internal sealed class EngineError
{
    internal const int UnknownVariable = 101, CircularReference = 102, InvalidEquation = 103, CaseNotFound = 104, AppropriationNotFound = 105, InflationFailed = 106;
    internal int Code, Row, Severity;
    internal string Message;
}

internal sealed class EngineException : Exception
{
    internal readonly int Code, Row;
    internal EngineException(int code, int row, string message) : base(message) { Code = code; Row = row; }
}

internal sealed class EngineRow
{
    internal int Indent;
    internal readonly Dictionary<int, string> Attributes = new Dictionary<int, string>();
    internal string Attr(int id) { string v; return Attributes.TryGetValue(id, out v) ? v : null; }
}

internal sealed class EngineCase
{
    internal int Id;
    internal string Title, Description;
    internal unsafe sbyte* AnsiTitle, AnsiDescription;
    internal readonly List<TCase.TEntry> Entries = new List<TCase.TEntry>();
}

internal sealed class EngineResults
{
    internal EngineModel Model;
    internal int CaseId;
    internal bool IsBaseYear;
    internal double[] Values;
    internal double[][] Draws; // per row, null without risk
}

internal sealed class EngineCaseResults
{
    internal EngineModel Model;
    internal int CaseId;
    internal List<EngineResults> List { get { return Model.Results.Where(r => r.CaseId == CaseId).ToList(); } }
}

/// <summary>One model: what a TItemManager, TCaseManager, TResultsManager and TVariableWeb point at.</summary>
internal sealed class EngineModel
{
    // Row attributes the engine reads (numbers of Row.AttributeID).
    internal const int UniqueID = 22, Equation = 24, FiscalYear = 25, Appropriation = 4, RiskForm = 62, RiskAdjustedSE = 63,
        RiskLow = 64, RiskHigh = 66, RiskSeed = 73, ReportableBaseYear = 129;
    internal const int Iterations = 1000;

    internal readonly List<EngineRow> Rows = new List<EngineRow>();
    internal readonly List<EngineCase> Cases = new List<EngineCase>();
    internal readonly List<EngineResults> Results = new List<EngineResults>();
    internal readonly List<IntPtr> Errors = new List<IntPtr>(); // TError*
    internal int NextCaseId = 1, FirstYear, LastYear, DefaultCaseId, BaselineCaseId;
    internal bool SearchByTerm;
    internal IntPtr HasCode, HasTerm, InflateCode, InflateTerm; // the inflation callbacks

    internal int Parent(int row)
    {
        for (int i = row - 1; i >= 0; i--) if (Rows[i].Indent < Rows[row].Indent) return i;
        return -1;
    }

    internal IEnumerable<int> Children(int row)
    {
        for (int i = row + 1; i < Rows.Count && Rows[i].Indent > Rows[row].Indent; i++)
            if (Parent(i) == row) yield return i;
    }

    /// <summary>The row itself or the nearest ancestor that sets the attribute; -1 if none.</summary>
    internal int InheritedRow(int row, int attr)
    {
        for (int r = row; r >= 0; r = Parent(r)) if (Rows[r].Attr(attr) != null) return r;
        return -1;
    }

    internal string Inherited(int row, int attr) { int r = InheritedRow(row, attr); return r < 0 ? null : Rows[r].Attr(attr); }

    internal int FindRow(string uniqueId)
    {
        return Rows.FindIndex(r => string.Equals(r.Attr(UniqueID), uniqueId, StringComparison.OrdinalIgnoreCase));
    }

    internal static IEnumerable<string> Names(string equation)
    {
        return Regex.Matches(equation ?? "", @"[A-Za-z_][A-Za-z0-9_]*").Cast<Match>().Select(m => m.Value).Distinct(StringComparer.OrdinalIgnoreCase);
    }

    internal unsafe void AddError(int code, int row, string message)
    {
        TError* e = Native.Alloc(new TError { Code = code, Row = row, Severity = 1, Message = Native.Put(message) });
        Errors.Add((IntPtr)e);
    }

    internal bool Calculate(int caseId)
    {
        Errors.Clear();
        EngineCase c = Cases.Find(x => x.Id == caseId);
        if (c == null) { AddError(EngineError.CaseNotFound, -1, "Case " + caseId + " not found."); return false; }
        int n = Rows.Count;
        double[][] factors = new double[n][];
        for (int r = 0; r < n; r++)
        {
            string spec = RiskSpec(Rows[r]);
            if (spec != null) factors[r] = Sample(spec, Iterations, int.Parse(Rows[r].Attr(RiskSeed) ?? (r + 1).ToString()));
        }
        bool risk = factors.Any(f => f != null);
        EngineResults res = new EngineResults { Model = this, CaseId = caseId, Values = new double[n], Draws = risk ? new double[n][] : null };
        try
        {
            for (int k = -1; k < (risk ? Iterations : 0); k++)
            {
                double?[] memo = new double?[n];
                for (int r = 0; r < n; r++)
                {
                    double v = Eval(r, k, c, factors, memo, new HashSet<int>());
                    if (k < 0) res.Values[r] = v;
                    else (res.Draws[r] ?? (res.Draws[r] = new double[Iterations]))[k] = v;
                }
            }
        }
        catch (EngineException e)
        {
            AddError(e.Code, e.Row, e.Message);
            return false;
        }
        Results.Add(res);
        return true;
    }

    private double Eval(int r, int k, EngineCase c, double[][] factors, double?[] memo, HashSet<int> visiting)
    {
        if (memo[r].HasValue) return memo[r].Value;
        if (!visiting.Add(r)) throw new EngineException(EngineError.CircularReference, r, "Row " + r + " refers to itself.");
        double v;
        List<TCase.TEntry> entries = c.Entries.Where(e => e.Row == r).ToList();
        string equation = Rows[r].Attr(Equation);
        if (entries.Count > 0) v = entries.Sum(e => e.Value);
        else if (!string.IsNullOrEmpty(equation))
        {
            string expr = Regex.Replace(equation, @"[A-Za-z_][A-Za-z0-9_]*", m =>
            {
                int target = FindRow(m.Value);
                if (target < 0) throw new EngineException(EngineError.UnknownVariable, r, "Unknown variable " + m.Value + " in row " + r + ".");
                return "(" + Eval(target, k, c, factors, memo, visiting).ToString("R", CultureInfo.InvariantCulture) + ")";
            });
            try { v = Convert.ToDouble(new DataTable().Compute(expr, ""), CultureInfo.InvariantCulture); }
            catch (Exception ex) when (!(ex is EngineException)) { throw new EngineException(EngineError.InvalidEquation, r, "Invalid equation in row " + r + ": " + equation); }
        }
        else v = Children(r).Sum(child => Eval(child, k, c, factors, memo, visiting));
        if (k >= 0 && factors[r] != null) v *= factors[r][k];
        visiting.Remove(r);
        memo[r] = v;
        return v;
    }

    private static string RiskSpec(EngineRow row)
    {
        string form = row.Attr(RiskForm);
        if (form == null) return null;
        return string.Equals(form, "Normal", StringComparison.OrdinalIgnoreCase)
            ? "Normal(" + row.Attr(RiskAdjustedSE) + ")"
            : form + "(" + row.Attr(RiskLow) + "," + row.Attr(RiskHigh) + ")";
    }

    /// <summary>
    /// Latin hypercube sample of a spec "Triangular(low,high)", "Uniform(low,high)" or
    /// "Normal(se)": factors of the point estimate (the triangle's mode and the normal's mean are 1).
    /// </summary>
    internal static double[] Sample(string spec, int count, int seed)
    {
        Match m = Regex.Match(spec ?? "", @"^\s*(\w+)\s*\(([^)]*)\)\s*$");
        if (!m.Success) throw new ArgumentException("Invalid risk specification: " + spec);
        double[] p = m.Groups[2].Value.Split(',').Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
        Func<double, double> inverse;
        switch (m.Groups[1].Value.ToLowerInvariant())
        {
            case "triangular": inverse = u => Triangular.InvCDF(p[0], p[1], 1.0, u); break;
            case "uniform": inverse = u => ContinuousUniform.InvCDF(p[0], p[1], u); break;
            case "normal": inverse = u => Normal.InvCDF(1.0, p[0], u); break;
            default: throw new ArgumentException("Unknown risk form: " + m.Groups[1].Value);
        }
        Random random = new Random(seed);
        double[] draws = Enumerable.Range(0, count).Select(i => inverse((i + random.NextDouble()) / count)).ToArray();
        for (int i = count - 1; i > 0; i--) { int j = random.Next(i + 1); double t = draws[i]; draws[i] = draws[j]; draws[j] = t; }
        return draws;
    }

    /// <summary>The row's value moved from its fiscal year's dollars to its reportable base year.</summary>
    internal unsafe double ToBaseYear(int row, double value)
    {
        string app = Inherited(row, Appropriation), fy = Inherited(row, FiscalYear), by = Inherited(row, ReportableBaseYear);
        if (app == null || fy == null || by == null || fy == by) return value;
        short from = short.Parse(fy), to = short.Parse(by);
        if (SearchByTerm)
        {
            sbyte* term = Native.Ansi(app);
            try
            {
                if (((delegate* unmanaged[Stdcall]<sbyte*, byte, byte>)HasTerm)(term, 1) == 0)
                    throw new EngineException(EngineError.AppropriationNotFound, row, "Appropriation " + app + " not found.");
                return ((delegate* unmanaged[Stdcall]<sbyte*, double, short, short, int, double>)InflateTerm)(term, value, from, to, 0);
            }
            finally { Marshal.FreeHGlobal((IntPtr)term); }
        }
        int code;
        if (!int.TryParse(app, out code) || ((delegate* unmanaged[Stdcall]<int, byte, byte>)HasCode)(code, 1) == 0)
            throw new EngineException(EngineError.AppropriationNotFound, row, "Appropriation " + app + " not found.");
        return ((delegate* unmanaged[Stdcall]<int, double, short, short, int, double>)InflateCode)(code, value, from, to, 0);
    }

    /// <summary>Base-year results of a calculation, or null (with an error) when inflation fails.</summary>
    internal EngineResults ToBaseYear(EngineResults source, bool withRisk)
    {
        if (source.IsBaseYear) return source;
        if (HasCode == IntPtr.Zero) return null;
        Errors.Clear();
        EngineResults by = new EngineResults { Model = this, CaseId = source.CaseId, IsBaseYear = true, Values = new double[source.Values.Length] };
        try
        {
            for (int r = 0; r < source.Values.Length; r++) by.Values[r] = ToBaseYear(r, source.Values[r]);
            if (withRisk && source.Draws != null)
                by.Draws = source.Draws.Select((d, r) => d == null ? null : d.Select(v => ToBaseYear(r, v)).ToArray()).ToArray();
        }
        catch (Exception e)
        {
            EngineException known = e as EngineException;
            AddError(known == null ? EngineError.InflationFailed : known.Code, known == null ? -1 : known.Row, e.Message);
            return null;
        }
        return by;
    }
}
