/*
 * Wraps a native TResults, reporting whether risk statistics exist and returning a new Results
 * wrapper around whatever TResults_GetBY hands back; Dispose(true) hands teardown to Cleanup.
 */
using System;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    public class ResultsBase
    {
        protected unsafe DeltaCursor* m_InternalRef;
    }

    public partial class Results : ResultsBase, IDisposable
    {
        unsafe private TResults* m_Results;
        [MarshalAs(UnmanagedType.U1)]
        private bool m_IsPersonal = false;

       

        #region Properties

        /// <summary>
        /// Asked of the native side on each read; nothing is cached here.
        /// </summary>
        unsafe public bool HasRiskStats
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return m_Results->TResults_HasRiskStats();
            }
        }

        public bool IsLinked
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return !m_IsPersonal; }
        }
        #endregion

        #region RowProperties

        /// <summary>
        /// Forwards IsWithRiskOK together with a fixed true to TResults_GetBY; a null pointer gives
        /// null, otherwise the returned pointer is wrapped in a new Results.
        /// </summary>
        unsafe public Results GetBYResults([MarshalAs(UnmanagedType.U1)]bool IsWithRiskOK)
        {
            TResults* results = null;

            //if the row has risk the use results with risk otherwise use the deterministic
            results = m_Results->TResults_GetBY(IsWithRiskOK, true);

            if (results == null)
            {
                return null;
            }
            else
            {
                return new Results(results);
            }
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
    }
}
