/*
 * Exposes a native TSessionFormat object, m_Formatter, through write-only flags that pass straight
 * to Module1 routines. It also offers IsLinked, the inverse of m_IsPersonal, and the standard
 * Dispose pattern.
 */
namespace WeldeMex.Aceit.AceEngine
{
    using System;
    using System.Runtime.InteropServices;
    using WeldeMex.Aceit.Packager;

    public partial class SessionFormat : SessionFormatBase, IDisposable
    {
        private unsafe TSessionFormat* m_Formatter;
        private bool m_IsPersonal;

        protected virtual void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
            if (disposing)
            {
                this.DisposeManaged();
            }
        }

        /// <summary>
        /// Set-only: the value goes to Module1.bcv as a single byte and cannot be read back through
        /// this property.
        /// </summary>
        public unsafe bool HasRiskConfidence
        {
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                Module1.bcv(this.m_Formatter, value);
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Set-only like HasRiskConfidence, forwarding to Module1.bcu.
        /// </summary>
        public unsafe bool IsUsingEuropeanNotation
        {
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                Module1.bcu(this.m_Formatter, value);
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
    }
}
