/*
 * Wraps a native TSectionArray as a non-thread-safe ICollection with a nested Iterator. IsLinked
 * starts true and can be set false once, which moves the collection onto a private copy of the
 * array. The Iterator keeps its own EnumNode block copied from its source and tracks a position
 * index that starts before the first section.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    public class SectionCollectionBase
    {
        protected unsafe EnumNode* m_InternalRef;
    }

    public partial class SectionCollection : SectionCollectionBase, ICollection, IDisposable
    {
        /// <summary>
        /// Points at shared native data while linked, and at this collection's own block after
        /// IsLinked is set false.
        /// </summary>
        unsafe private TSectionArray* m_Sections;

        [MarshalAs(UnmanagedType.U1)]
        private bool m_IsPersonal = false;

        #region Properties
        unsafe public bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return !m_IsPersonal;
            }
            [param: MarshalAs(UnmanagedType.U1)]set
            {
                // Acts only on a linked-to-personal switch; the block from AllocHGlobal is filled
                // by operator_AS_TWO from m_Sections and the returned pointer is kept. Assigning
                // true never relinks.
                if (!m_IsPersonal && !value)
                {
                    //if setting to personal then make a copy of the interal ref
                    TSectionArray* internalRef = (TSectionArray*)Marshal.AllocHGlobal(sizeof(TSectionArray)).ToPointer();
                    internalRef = internalRef->operator_AS_TWO(m_Sections);
                    m_Sections = internalRef;
                    m_IsPersonal = true;

                }
            }
        }

        /// <summary>
        /// IsSynchronized is false and SyncRoot is the collection itself, so any locking is up to
        /// the caller.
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
            unsafe private EnumNode* m_Sections;
            private int m_SectionIndex;

            /// <summary>
            /// Allocates an EnumNode-sized unmanaged block, fills it from Source through
            /// operator_AS and keeps the returned pointer, so the iterator holds its own node; the
            /// index starts at -1, before the first section.
            /// </summary>
            unsafe public Iterator(EnumNode* Source)
            {
                m_Sections = (EnumNode*)Marshal.AllocHGlobal(sizeof(EnumNode)).ToPointer();
                m_Sections = m_Sections->operator_AS(Source);
                m_SectionIndex = -1;

            }

            virtual public Object Current
            {
                // Current delegates to GetCurrent; the setter discards any value assigned.
                get { return GetCurrent(); }
                set
                {
                }
            }

            unsafe public virtual void Reset()
            {
                // Reads the first eight bytes of the iterator's node as a long; zero there marks
                // the enumerator as outdated, and Reset throws instead of rewinding.
                if (0 == *(long *)m_Sections)
                {
                    throw (new System.InvalidOperationException("Enumerator is older than section collection."));
                }
                // -1 puts the position back before the first section, where a new iterator starts.
                m_SectionIndex = -1;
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
