/*
 * Wraps a native results list, the TResultsManager pointer m_ResultsList, as a managed collection.
 * Find and GetLatestResult ask Module1 for a native pointer and return null when it is null;
 * otherwise they return a fresh managed wrapper around it. Clear forwards directly. IsLinked is
 * the inverse of m_IsPersonal. The nested Iterator holds a ResultsHandle pointer, a native
 * iterator pointer and an IsFirstTime flag, and disposes through the same pattern as the
 * collection.
 */
namespace WeldeMex.Aceit.AceEngine
{
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using WeldeMex.Aceit.Packager;

    public partial class ResultsCollection : ResultsCollectionBase, IDisposable, ICollection
    {
        private unsafe TResultsManager* m_ResultsList;
        private bool m_IsPersonal;

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.DisposeManaged();
            }
        }

        /// <summary>
        /// A new CaseResultsCollection is built on every non-null result, so repeated lookups of
        /// one CaseID yield separate wrapper objects over whatever pointer Module1.azk returns.
        /// </summary>
        public unsafe CaseResultsCollection Find(int CaseID)
        {
            TCaseResults* pcaseresults = Module1.azk(this.m_ResultsList, CaseID);
            return ((pcaseresults == null) ? null : new CaseResultsCollection(pcaseresults));
        }

        public unsafe WeldeMex.Aceit.AceEngine.Results GetLatestResult()
        {
            TResults* presults = Module1.azm(this.m_ResultsList);
            return ((presults == null) ? null : new WeldeMex.Aceit.AceEngine.Results(presults));
        }

        public unsafe void Clear()
        {
            Module1.azj(this.m_ResultsList);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        public virtual bool IsSynchronized
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return false;
            }
        }

        /// <summary>
        /// True exactly when m_IsPersonal is false.
        /// </summary>
        public bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return !this.m_IsPersonal;
            }
        }

        public virtual object SyncRoot
        {
            get
            {
                return this;
            }
        }

        public partial class Iterator : IEnumerator, IDisposable
        {
            private long m_CreateTime;
            private unsafe ResultsHandle* m_ResultsList;
            private unsafe TResultsManager.iterator* m_CurResults;
            private bool IsFirstTime;

            protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
            {
                if (disposing)
                {
                    this.DisposeManaged();
                }
            }

            public void Dispose()
            {
                this.Dispose(true);
                GC.SuppressFinalize(this);
            }

            public virtual object Current
            {
                // The setter discards any assigned value; only GetCurrent supplies the current
                // item.
                get { return GetCurrent(); }
                set
                {
                }
            }
        }
    }
}
