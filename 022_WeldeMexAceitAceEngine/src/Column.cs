/*
 * Wraps native columns and their manager. Column forwards its title, content type and content
 * checks to its TColumn; ColumnCollection looks columns up by ID, deletes them and exposes a
 * nested iterator. Find builds a new Column around the native pointer it gets back, so the wrapper
 * refers to the manager's own column. Both wrappers report IsLinked from m_IsPersonal and hand
 * Dispose(true) to Cleanup.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    public class ColumnBase
    {
        protected unsafe DockSlot* m_InternalRef;
    }

    public partial class Column : ColumnBase, IDisposable
    {
        [MarshalAs(UnmanagedType.U1)]
        private bool m_IsPersonal = false;
        /// <summary>
        /// Every property read and content check dereferences this pointer.
        /// </summary>
        unsafe private TColumn* m_Column;

        #region Properties

        public unsafe string Title
        {
            get
            {
                // Copies the native null-terminated title into a new managed string on each read.
                return new string(m_Column->TColumn_GetTitle());
            }
        }

        /// <summary>
        /// Write-only: the Content value is cast by its number to TColumn.TContent and passed
        /// through TColumn_ToContent with -1 before being stored, so these enum numbers must match
        /// the native ones.
        /// </summary>
        public unsafe Content Type
        {
            set
            {
                TColumn.TContent content = TColumn.TColumn_ToContent((TColumn.TContent)value, -1);
                m_Column->TColumn_SetContent(content);
            }
        }

        public bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return !m_IsPersonal;
            }
        }
        #endregion

        #region ContentChecks

        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public bool IsNonCost()
        {
            return m_Column->TColumn_IsNonCost();
        }

        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public bool IsFEC()
        {
            return m_Column->TColumn_IsFEC();
        }

        [return: MarshalAs(UnmanagedType.U1)]
        unsafe public bool IsDEC()
        {
            return m_Column->TColumn_IsDEC();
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

        /// <summary>
        /// Values step in units of 16, from 16 (0x10) to 1280 (0x500), and Any is 4080, 0xFF0,
        /// which covers bits 4 to 11 that every other member sits within.
        /// </summary>
        public enum CellBehavior
        {
            Normal = 16,
            Cost = 32,
            Comment = 48,
            Date = 64,
            Generic = 256,
            Category = 512,
            FYInput = 768,
            Case = 1024,
            Input = 1280,
            Any = 4080
        }

        /// <summary>
        /// Numbered with gaps (6 to 10 unused) and Any at 99; these numbers are what the Type
        /// setter hands to the native side.
        /// </summary>
        public enum Content
        {
            Normal = 0,
            Cost = 1,
            Comment = 2,
            Date = 3,
            NoSum = 4,
            NoSumCost = 5,
            Generic = 11,
            Category = 12,
            FYInput = 13,
            CaseCol = 14,
            Any = 99
        }

        /// <summary>
        /// Values sit in bits 12 to 14 (Sum 0x1000, Maximum 0x3000, Any 0x7000), clear of the 0xFF0
        /// range CellBehavior uses, so one value from each could share an int without overlap.
        /// </summary>
        public enum RollUpBehavior
        {
            NoSum = 0,
            Sum = 4096,
            Minimum = 8192,
            Maximum = 12288,
            Any = 28672
        }
    }

    public class ColumnCollectionBase
    {
        protected unsafe QueryRecord* m_InternalRef;
    }

    public partial class ColumnCollection : ColumnCollectionBase, ICollection, IDisposable
    {
        unsafe private TColumnManager* m_Columns;
        [MarshalAs(UnmanagedType.U1)]
        private bool m_IsPersonal = false;

        #region Properties

        public bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return !m_IsPersonal;
            }
        }

        /// <summary>
        /// Not thread-safe: callers needing a lock should take it on SyncRoot, which is the
        /// collection itself.
        /// </summary>
        virtual public bool IsSynchronized
        {
            [return: MarshalAs(UnmanagedType.U1)]get { return false; }
        }

        virtual public Object SyncRoot
        {
            get { return this; }
        }
        #endregion

        #region Find

        /// <summary>
        /// Returns null whenever the engine gives no valid column for ColID.
        /// </summary>
        unsafe public Column Find(int ColID)
        {
            // The && short-circuit keeps IsColumnValid from ever seeing a null pointer.
            TColumn* pColumn = m_Columns->TColumnManager_RefColumn(ColID);
            if ((pColumn != null) && Module1.IsColumnValid(pColumn))
            {
                return new Column(pColumn);
            }
            else
            {
                return null;
            }
        }
        #endregion



        #region Operations

        unsafe public void Remove(int ColID)
        {
            // Passes false as the second argument and returns nothing, so the caller gets no
            // report of whether ColID existed.
            m_Columns->TColumnManager_DeleteColumn(ColID, false);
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

        #region Iterator
        public partial class Iterator : IEnumerator, IDisposable
        {
            private long m_CreateTime;
            /// <summary>
            /// Same pointer type as the collection's m_InternalRef.
            /// </summary>
            unsafe private QueryRecord* m_Columns;
            unsafe private TColumnManager.iterator* m_CurColumn;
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
        #endregion Iterator
    }
}
