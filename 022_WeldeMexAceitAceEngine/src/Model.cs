/*
 * Presents a native item list, reached through the TItemManager pointer m_Items, as a managed
 * collection of Row objects. Insert, remove, move, indent and clear each pass m_Items and their
 * arguments to a Module1 routine and return its result unchanged, so any bounds handling happens
 * in native code. Case updates reach managed subscribers through the CaseUpdate event, which
 * FireCaseUpdate or raise_CaseUpdate raises. The nested Iterator keeps its own native iterator
 * pointer and a position, and like Model it releases resources through the standard Dispose
 * pattern.
 */
namespace WeldeMex.Aceit.AceEngine
{
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    using WeldeMex.Aceit.Packager;

    public partial class Model : NativeEntryBase, IDisposable, ICollection
    {
        public delegate void CaseUpdateEventHandler(object source, CaseUpdateArgs e);

        private unsafe TItemManager* m_Items;
        public event Model.CaseUpdateEventHandler CaseUpdate;

        /// <summary>
        /// Only the disposing path does work; a call with false, as from a finalizer, releases
        /// nothing here.
        /// </summary>
        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.DisposeManaged();
            }
        }

        /// <summary>
        /// The handler is copied to a local before the null check, so an unsubscribe between the
        /// check and the call cannot cause a null invocation. The result is always true, whether or
        /// not anyone is subscribed.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool FireCaseUpdate(int Row, int CaseID)
        {
            CaseUpdateArgs e = new CaseUpdateArgs(Row, CaseID);
            Model.CaseUpdateEventHandler handler = this.CaseUpdate;
            if (handler != null)
            {
                handler(this, e);
            }
            return true;
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool IndentAt(int FirstItemPosition, int NumItems, int DeltaIndent)
        {
            return Module1.ayu(this.m_Items, FirstItemPosition, NumItems, DeltaIndent);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool InsertAt(int InsertionPoint, int NumItemsToAdd)
        {
            return Module1.ayx(this.m_Items, InsertionPoint, NumItemsToAdd);
        }

        /// <summary>
        /// Returns null both when no item manager exists and when Module1.azf finds no item at
        /// Index. Otherwise each access wraps the pointer in a new Row, so two reads of the same
        /// index give distinct objects.
        /// </summary>
        public unsafe Row this[int Index]
        {
            get
            {
                if (this.m_Items == null)
                {
                    return null;
                }
                TItem* pitem = Module1.azf(this.m_Items, Index);
                return ((pitem == null) ? null : new Row(pitem));
            }
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool MoveAt(int FirstItemPosition, int NumItems, int InsertionPoint)
        {
            // The fixed fifth argument 0 is passed on every move.
            return Module1.ayv(this.m_Items, FirstItemPosition, NumItems, InsertionPoint, 0);
        }

        [return: MarshalAs(UnmanagedType.U1)]
        public unsafe bool RemoveAt(int FirstItemPosition, int NumItemsToRemove)
        {
            return Module1.ayw(this.m_Items, FirstItemPosition, NumItemsToRemove);
        }

        public unsafe void Clear()
        {
            Module1.ayt(this.m_Items);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Reports false, so callers sharing the collection across threads must lock SyncRoot,
        /// which is the Model itself.
        /// </summary>
        public virtual bool IsSynchronized
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return false;
            }
        }

        public virtual object SyncRoot
        {
            get
            {
                return this;
            }
        }

        protected void raise_CaseUpdate(object value0, CaseUpdateArgs value1)
        {
            Model.CaseUpdateEventHandler caseUpdate = this.CaseUpdate;
            if (caseUpdate != null)
            {
                caseUpdate(value0, value1);
            }
        }

        public partial class Iterator : IEnumerator, IDisposable
        {
            private long m_CreateTime;
            private unsafe ItemIterator* m_Items;
            private int m_Position;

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
                get { return GetCurrent(); }
                set
                {
                }
            }
        }
    }
}
