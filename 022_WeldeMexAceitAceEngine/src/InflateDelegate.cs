/*
 * Adapts an AppropriationCache into a set of callbacks shaped for native callers. The constructor
 * binds six delegates to instance methods and stores them in fields, which keeps each delegate
 * reachable for as long as this object lives. Every callback converts its raw arguments and
 * forwards them to the cache, so all lookups and inflation math happen there: a null-terminated
 * sbyte* becomes a managed string, and an int becomes InflationMethodEnum. Boolean results and
 * flags are marshaled as single bytes.
 */
using System;
using System.Runtime.InteropServices;
using WeldeMex.Aceit.Librarian.Inflation;

internal partial class InflateDelegate
{
    private AppropriationCache m_Cache;
    private Delegate m_CodeDelegate;
    private Delegate m_GetCodeFromTermDelegate;
    private Delegate m_GetTermFromCodeDelegate;
    private Delegate m_HasCodeDelegate;
    private Delegate m_HasTermDelegate;
    private Delegate m_TermDelegate;

    /// <summary>
    /// Always passes true as the second FindAppropriation argument, the slot that
    /// HasAppropriationByTerm fills from IncludeActiveTables. A term the cache does not find yields
    /// 0.0 rather than an error.
    /// </summary>
    private unsafe double GetCodeFromTerm(sbyte* term)
    {
        Appropriation appropriation = this.m_Cache.FindAppropriation(new string(term), true);
        return ((appropriation == null) ? 0.0 : appropriation.Code);
    }

    /// <summary>
    /// m_Cache is assigned before the delegates are built, and each delegate type below mirrors the
    /// signature of the method it wraps.
    /// </summary>
    public unsafe InflateDelegate(AppropriationCache Cache)
    {
        this.m_Cache = Cache;
        this.m_CodeDelegate = new CodeDelegate(this.InflateCode);
        this.m_TermDelegate = new TermDelegate(this.InflateTerm);
        this.m_HasCodeDelegate = new HasCodeDelegate(this.HasAppropriationByCode);
        this.m_HasTermDelegate = new HasTermDelegate(this.HasAppropriationByTerm);
        this.m_GetCodeFromTermDelegate = new GetCodeFromTermDelegate(this.GetCodeFromTerm);
        this.m_GetTermFromCodeDelegate = new GetTermFromCodeDelegate(this.GetTermFromCode);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    private bool HasAppropriationByCode(int code, [MarshalAs(UnmanagedType.U1)] bool IncludeActiveTables)
    {
        return (this.m_Cache.FindAppropriation(code, IncludeActiveTables) != null);
    }

    [return: MarshalAs(UnmanagedType.U1)]
    private unsafe bool HasAppropriationByTerm(sbyte* term, [MarshalAs(UnmanagedType.U1)] bool IncludeActiveTables)
    {
        return (this.m_Cache.FindAppropriation(new string(term), IncludeActiveTables) != null);
    }

    /// <summary>
    /// The int is cast to InflationMethodEnum without a range check, so any value reaches
    /// InflateByCode.
    /// </summary>
    private double InflateCode(int code, double value, short fromYear, short toYear, int method)
    {
        return this.m_Cache.InflateByCode(code, value, fromYear, toYear, (InflationMethodEnum) method);
    }

    private unsafe double InflateTerm(sbyte* term, double value, short fromYear, short toYear, int method)
    {
        return this.m_Cache.InflateByTerm(new string(term), value, fromYear, toYear, (InflationMethodEnum) method);
    }

    private delegate double CodeDelegate(int code, double value, short fromYear, short toYear, int method);

    private unsafe delegate double GetCodeFromTermDelegate(sbyte* term);

    private unsafe delegate sbyte* GetTermFromCodeDelegate(int code);

    [return: MarshalAs(UnmanagedType.U1)]
    private delegate bool HasCodeDelegate(int code, [MarshalAs(UnmanagedType.U1)] bool IncludeActiveTables);

    [return: MarshalAs(UnmanagedType.U1)]
    private unsafe delegate bool HasTermDelegate(sbyte* term, [MarshalAs(UnmanagedType.U1)] bool IncludeActiveTables);

    private unsafe delegate double TermDelegate(sbyte* code, double value, short formYear, short toYear, int method);
}
