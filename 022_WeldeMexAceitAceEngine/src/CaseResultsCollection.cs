/*
 * Wraps a native TCaseResults list as a non-thread-safe ICollection with its own nested Iterator.
 * Clear forwards straight to the native list, IsLinked reports whether the wrapper still refers to
 * shared native data, and Dispose(true) on both the collection and the iterator hands teardown to
 * Cleanup.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections;

namespace WeldeMex.Aceit.AceEngine
{
    public class CaseResultsCollectionBase
    {
        protected unsafe DateDescriptor* m_InternalRef;
    }

    public partial class CaseResultsCollection : CaseResultsCollectionBase, ICollection, IDisposable
    {
        /// <summary>
        /// Clear empties the native list this points to.
        /// </summary>
        unsafe private TCaseResults* m_ResultsList;
        #region different
        [MarshalAs(UnmanagedType.U1)]
        private bool m_IsPersonal = false;


        /// <summary>
        /// Reports false and SyncRoot returns the collection itself, so callers needing thread
        /// safety must lock on SyncRoot themselves.
        /// </summary>
        virtual public bool IsSynchronized 
        {
            [return: MarshalAs(UnmanagedType.U1)]get { return false; }
        }

        virtual public Object SyncRoot
        {
            get { return this; }
        }
        #endregion different

        #region Properties

        /// <summary>
        /// Read-only: it reports the inverse of m_IsPersonal and offers no setter.
        /// </summary>
        public bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return !m_IsPersonal;
            }
        }
        #endregion

        #region Methods

        unsafe public void Clear()
        {
            m_ResultsList->Clear();
        }
        #endregion

        #region IDisposible
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool isDisposing)
        {
            if (isDisposing)
            {
                Cleanup();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion

        #region Enumerator

        public partial class Iterator : IEnumerator, IDisposable
        {
            private long m_CreateTime;
            /// <summary>
            /// Holds the same pointer type as the collection's m_InternalRef, not a TCaseResults
            /// pointer.
            /// </summary>
            unsafe private DateDescriptor* m_ResultsList;
            unsafe private TCaseResults.iterator* m_CurResults;
            private bool IsFirstTime;

            unsafe virtual public Object Current
            {
                // Current delegates to GetCurrent; the setter discards any value assigned.
                get { return GetCurrent(); }
                set
                {
                }
            }

            #region IDisposible
            protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool isDisposing)
            {
                if (isDisposing)
                {
                    Cleanup();
                }
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }
            #endregion
        }
        #endregion
    }
}
