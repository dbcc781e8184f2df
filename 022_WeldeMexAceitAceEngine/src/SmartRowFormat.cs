using System;
using System.Runtime.InteropServices;

namespace WeldeMex.Aceit.AceEngine
{
    public class RowFormatBase
    {
        protected unsafe ElementLink* m_InternalRef;
    }

    public partial class RowFormat : RowFormatBase, IDisposable
    {
        unsafe private TSmartRowFormat* m_Format;

        #region Properties


        /// <summary>
        /// Gets a value indicating if the class is a refrence to a live object
        /// </summary>
        public unsafe bool IsLinked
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
        #endregion
        /// <summary>
        /// Gets value specifying whether the number is a cost, non-cost, or a date
        /// </summary>
        public unsafe CaseConfiguration.Units Units
        {
            get
            {
                return (CaseConfiguration.Units)m_Format->TSmartRowFormat_GetUnits();
            }
        }

        /// <summary>
        /// Gets value specifying whether the number has a numerial seperator
        /// </summary>
        public unsafe bool HasSeparator
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return m_Format->TSmartRowFormat_HasSeparator();
            }
        }

        /// <summary>
        /// Gets value specifying whether the number has a decimal
        /// </summary>
        public unsafe bool HasDecimal
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return m_Format->TSmartRowFormat_HasDecimal();
            }
        }

        /// <summary>
        /// Gets the precision of the number
        /// </summary>
        public unsafe short Precision
        {
            get
            {
                return (short)m_Format->TSmartRowFormat_GetPrecision();
            }
        }

        /// <summary>
        /// Gets the base year of a cost number formated in constant year dollars
        /// </summary>
        public unsafe short BaseYear
        {
            get
            {
                return (short)m_Format->TSmartRowFormat_GetConstYear();
            }
        }

        /// <summary>
        /// Explicit codes 0 to 3. Keep the numbers if values are added.
        /// </summary>
        public enum FormatType
        {
            Default = 0,
            Cost = 1,
            NonCost = 2,
            Date = 3
        }
        #region IDisposible
        /// <summary>
        /// Cleanup runs only on an explicit Dispose; a call with false does nothing.
        /// </summary>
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
