/*
 * Purely managed description of a section: an ID, a description and a start and end row. It offers
 * a copying constructor, always reports IsLinked as false, and on Dispose(true) clears its
 * strings.
 */
using System;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    public class Section : IDisposable
    {
        private string m_ID;
        private string m_Desc;
        private int m_StartRow;
        private int m_EndRow;

        /// <summary>
        /// Copies all four fields from Source; a null Source throws NullReferenceException on the
        /// first read.
        /// </summary>
        public Section(Section Source)
        {
            m_ID = Source.m_ID;
            m_Desc = Source.m_Desc;
            m_EndRow = Source.m_EndRow;
            m_StartRow = Source.m_StartRow;
        }

        /// <summary>
        /// Strings start empty rather than null, and StartRow and EndRow stay at 0.
        /// </summary>
        public Section()
        {
            m_ID = "";
            m_Desc = "";
        }

        /// <summary>
        /// After Dispose, ID and Description read as null, not as empty strings.
        /// </summary>
        private void Cleanup()
        {
            m_ID = null;
            m_Desc = null;
        }

        public string Description
        {
            get
            {
                return m_Desc;
            }
            set
            {
                m_Desc = value;
            }
        }

        public string ID
        {
            get
            {
                return m_ID;
            }
            set
            {
                m_ID = value;
            }
        }

        /// <summary>
        /// Nothing keeps StartRow at or below EndRow; callers must keep the range in order
        /// themselves.
        /// </summary>
        public int StartRow
        {
            get
            {
                return m_StartRow;
            }
            set
            {
                m_StartRow = value;
            }
        }

        public int EndRow
        {
            get
            {
                return m_EndRow;
            }
            set
            {
                m_EndRow = value;
            }
        }

        /// <summary>
        /// No native data backs a Section, so this always reads false and the setter ignores its
        /// value.
        /// </summary>
        public bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return false;
            }
            [param: MarshalAs(UnmanagedType.U1)]set
            {
                return;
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
}
