/*
 * Wraps a native LC_INFO block of learning settings, starting linked to the block it was given and
 * able to switch once to a private copy through IsLinked; it also defines the learning theory and
 * reference enums.
 */
using System;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    public partial class LearningProperties : ProcessingBase, IDisposable
    {
        unsafe private LC_INFO* m_Info;
        [MarshalAs(UnmanagedType.U1)]
        private bool m_IsPersonal = false;

        public unsafe bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return !m_IsPersonal;
            }
            [param: MarshalAs(UnmanagedType.U1)]set
            {
                // Only a linked-to-personal switch acts: operator_AS_TWO_INFO fills the newly
                // allocated block from m_Info, and its returned pointer replaces m_Info. Setting
                // true, or false again, changes nothing.
                if (!m_IsPersonal && !value)
                {
                    //if setting to personal then make a copy of the interal ref
                    LC_INFO* pTempLC = (LC_INFO*)Marshal.AllocHGlobal(sizeof(LC_INFO)).ToPointer();

                    pTempLC = pTempLC->operator_AS_TWO_INFO(m_Info);
                    m_Info = pTempLC;

                    m_IsPersonal = true;
                }
            }
        }

        /// <summary>
        /// Both enums start at 1, so a default-initialised value of 0 matches no member.
        /// </summary>
        public enum LearningTheory
        {
            UnitTheory = 1,
            CumulativeAverageTheory = 2
        }

        public enum LearningReference
        {
            UnitReference = 1,
            CumulativeAverageReference = 2,
            LotReference = 3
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
