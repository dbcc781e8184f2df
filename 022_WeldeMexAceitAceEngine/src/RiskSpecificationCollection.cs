/*
 * Presents a native risk specification list, the TRiskSpecList pointer m_Specs, as a managed
 * ICollection. It disposes through the standard pattern, calling DisposeManaged only when
 * disposing is true. IsLinked reports the inverse of m_IsPersonal. IsSynchronized is false and
 * SyncRoot is the collection itself, so shared use across threads needs a lock on SyncRoot. The
 * nested Iterator holds a RiskSpecHandle pointer and a RiskSpecNative.iterator pointer; its
 * Current getter defers to GetCurrent while its setter ignores the value.
 */
namespace WeldeMex.Aceit.AceEngine
{
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using WeldeMex.Aceit.Packager;

    public partial class RiskSpecificationCollection : RiskSpecificationCollectionBase, IDisposable, ICollection
    {
        private bool m_IsPersonal;
        private unsafe TRiskSpecList* m_Specs;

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

        public virtual bool IsSynchronized
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return false;
            }
        }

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
            private unsafe RiskSpecHandle* m_SpecList;
            private unsafe RiskSpecNative.iterator* m_CurSpec;
            private bool IsFirstTime;

            protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
            {
                if (disposing)
                {
                    this.DisposeManaged();
                }
            }

            /// <summary>
            /// SuppressFinalize follows Dispose(true) so the runtime does not finalize an object
            /// already cleaned up.
            /// </summary>
            public void Dispose()
            {
                this.Dispose(true);
                GC.SuppressFinalize(this);
            }

            public virtual object Current
            {
                get { return GetCurrent(); }
                set
                {
                }
            }
        }
    }
}
