using System;
using System.Runtime.InteropServices;
using WeldeMex.Aceit.Librarian.Inflation;

// The rest of InflateDelegate: the term of a code, and the hand-over of its delegates to the
// engine, which calls them to inflate a row's values into its base year.
internal partial class InflateDelegate
{
    /// <summary>The appropriation's term as a native string, or null for an unknown code.</summary>
    private unsafe sbyte* GetTermFromCode(int code)
    {
        Appropriation appropriation = this.m_Cache.FindAppropriation(code, true);
        return ((appropriation == null) ? null : ((sbyte*) Marshal.StringToHGlobalAnsi(appropriation.Term).ToPointer()));
    }

    internal unsafe void Attach(TItemManager* Items)
    {
        Items->SetInflator(Marshal.GetFunctionPointerForDelegate(this.m_HasCodeDelegate), Marshal.GetFunctionPointerForDelegate(this.m_HasTermDelegate),
            Marshal.GetFunctionPointerForDelegate(this.m_CodeDelegate), Marshal.GetFunctionPointerForDelegate(this.m_TermDelegate));
    }
}

namespace WeldeMex.Aceit.AceEngine
{
    public unsafe partial class Model
    {
        private InflateDelegate m_Inflator;

        /// <summary>The appropriations the engine inflates base-year results with.</summary>
        public void SetInflation(AppropriationCache Cache)
        {
            m_Inflator = new InflateDelegate(Cache);
            m_Inflator.Attach(m_Items);
        }
    }
}
