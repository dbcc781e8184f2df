/*
 * Wraps native results lists as .NET collections of Results objects, and wraps one native results
 * block as row values and risk statistics. Each collection stores its native pointer twice: once
 * typed, for Count, and once as the handle that its Iterator takes and casts back to read Count
 * and At. An iterator owns a natively allocated position record, which Reset frees and replaces.
 * MoveNext must run before the current item is read, and every such read builds a fresh Results
 * wrapper around the native entry.
 */
using System;
using System.Collections;

namespace WeldeMex.Aceit.AceEngine
{
    // The rest of the results classes: a model's results, one case's results, one calculation's
    // results and a row's risk statistics.
    public unsafe partial class ResultsCollection
    {
        /// <summary>
        /// Both fields hold the same address under two types, and the cast copies nothing, so the
        /// native manager must outlive this collection.
        /// </summary>
        public ResultsCollection(TResultsManager* Results)
        {
            m_ResultsList = Results;
            m_InternalRef = (ResultsHandle*)Results;
        }

        public virtual int Count
        {
            get { return m_ResultsList->Count(); }
        }

        public virtual void CopyTo(Array array, int index)
        {
            // Fills consecutive slots from index onward through the enumerator. Array.SetValue
            // throws when the array runs out of room, and by then the earlier slots are already
            // written.
            foreach (Results r in this) array.SetValue(r, index++);
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void DisposeManaged()
        {
        }

        public partial class Iterator
        {
            public Iterator(ResultsHandle* Source)
            {
                m_ResultsList = Source;
                m_CreateTime = DateTime.Now.Ticks;
                Reset();
            }

            private object GetCurrent()
            {
                // The entry is fetched before the state check, so a null from At and an iterator
                // that has not yet moved both end in the same exception.
                TResults* results = ((TResultsManager*)m_ResultsList)->At(m_CurResults->Index);
                if (IsFirstTime || results == null) throw new InvalidOperationException("The iterator is not on a result.");
                return new Results(results);
            }

            public virtual bool MoveNext()
            {
                // The first call leaves the position where Reset put it and only clears the flag;
                // later calls step it by one. Starting from index 0 with a Count of 2, the calls
                // return true, true, then false.
                if (IsFirstTime) IsFirstTime = false; else m_CurResults->Index++;
                return m_CurResults->Index < ((TResultsManager*)m_ResultsList)->Count();
            }

            public virtual void Reset()
            {
                // The old position record is freed before a new one is allocated, so each Reset
                // swaps one native allocation for another.
                DisposeManaged();
                m_CurResults = (TResultsManager.iterator*)Native.@new((uint)sizeof(TResultsManager.iterator));
                IsFirstTime = true;
            }

            private void DisposeManaged()
            {
                Native.delete(m_CurResults);
                m_CurResults = null;
            }
        }
    }

    public unsafe partial class CaseResultsCollection
    {
        public CaseResultsCollection(TCaseResults* Results)
        {
            m_ResultsList = Results;
            // This follows the same pattern as ResultsCollection: the TCaseResults address is
            // stored again as a DateDescriptor handle, which the iterator casts back to
            // TCaseResults to read Count and At.
            m_InternalRef = (DateDescriptor*)Results;
        }

        public virtual int Count
        {
            get { return m_ResultsList->Count(); }
        }

        public virtual void CopyTo(Array array, int index)
        {
            foreach (Results r in this) array.SetValue(r, index++);
        }

        public virtual IEnumerator GetEnumerator()
        {
            return new Iterator(m_InternalRef);
        }

        private void Cleanup()
        {
        }

        public partial class Iterator
        {
            public Iterator(DateDescriptor* Source)
            {
                m_ResultsList = Source;
                m_CreateTime = DateTime.Now.Ticks;
                Reset();
            }

            private object GetCurrent()
            {
                TResults* results = ((TCaseResults*)m_ResultsList)->At(m_CurResults->Index);
                if (IsFirstTime || results == null) throw new InvalidOperationException("The iterator is not on a result.");
                return new Results(results);
            }

            public virtual bool MoveNext()
            {
                if (IsFirstTime) IsFirstTime = false; else m_CurResults->Index++;
                return m_CurResults->Index < ((TCaseResults*)m_ResultsList)->Count();
            }

            public virtual void Reset()
            {
                Cleanup();
                m_CurResults = (TCaseResults.iterator*)Native.@new((uint)sizeof(TCaseResults.iterator));
                IsFirstTime = true;
            }

            private void Cleanup()
            {
                Native.delete(m_CurResults);
                m_CurResults = null;
            }
        }
    }

    public unsafe partial class Results
    {
        public Results(TResults* Results)
        {
            m_Results = Results;
        }

        /// <summary>The row's value (its point estimate).</summary>
        public double GetValue(int Row)
        {
            return m_Results->GetValue(Row);
        }

        /// <summary>The row's risk statistics, or null when the results hold no risk.</summary>
        public RiskStatistics GetRiskStatistics(int Row)
        {
            TRiskRow* stats = m_Results->GetRiskRow(Row);
            // A null risk row means the results carry no risk data; otherwise the statistics wrap
            // that row with index 0.
            return stats == null ? null : new RiskStatistics(stats, 0);
        }

        private void Cleanup()
        {
        }
    }

    public unsafe partial class RiskStatistics
    {
        public RiskStatistics(TRiskRow* Stats, int Index)
        {
            m_Stats = Stats;
            m_Index = Index;
        }

        private void Destroy()
        {
        }
    }
}
