/*
 * Holds per-grid view state without touching any grid: a name, a control type, the sorted column
 * with its sort order, and a list of selected cell positions. The nested classes store each
 * selected cell as a column/row pair, where -1 marks an unset index. Callers set and read these
 * values.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace EvroRix
{
    public class DataGridViewControl
    {
        /// <summary>
        /// A single cell position; both indices start at -1 until a caller sets them.
        /// </summary>
        public class SelectedCellClass
        {
            private int m_columnIndex = -1;
            private int m_rowIndex = -1;

            public SelectedCellClass()
            {
                m_columnIndex = -1;
                m_rowIndex = -1;
            }

            public int ColumnIndex
            {
                get
                {
                    return m_columnIndex;
                }

                set
                {
                    m_columnIndex = value;
                }
            }

            public int RowIndex
            {
                get
                {
                    return m_rowIndex;
                }

                set
                {
                    m_rowIndex = value;
                }
            }

            /// <summary>
            /// True only when both indices are set; e.g. column 2 with row -1 is not valid.
            /// </summary>
            public bool IsValid()
            {
                if (ColumnIndex != -1 && RowIndex != -1)
                    return true;
                return false;
            }
        };

        /// <summary>
        /// Wraps the list of positions; the setter replaces the whole list, so code still holding
        /// the old list no longer sees changes made through this one.
        /// </summary>
        public class SelectedCellsClass
        {
            private List<SelectedCellClass> m_selectedCellList = new List<SelectedCellClass>();
            public List<SelectedCellClass> SelectedCellList
            {
                get
                {
                    return m_selectedCellList;
                }

                set
                {
                    m_selectedCellList = value;
                }
            }
        };

        private GlobalDefinitions.KBControlTypeEnum m_type;
        private string m_name = "";
        /// <summary>
        /// -1 together with SortOrder.None means no sort has been recorded.
        /// </summary>
        private int m_sortedColumnIndex = -1;
        private SortOrder m_sortOrder = SortOrder.None;
        /// <summary>
        /// Starts as an empty collection, so SelectedCells is non-null unless a caller assigns
        /// null.
        /// </summary>
        private SelectedCellsClass m_selectedCells = new SelectedCellsClass();

        public string Name
        {
            get
            {
                return m_name;
            }

            set
            {
                m_name = value;
            }
        }

        public GlobalDefinitions.KBControlTypeEnum Type
        {
            get
            {
                return m_type;
            }
        }

        public int SortedColumnIndex
        {
            get
            {
                return m_sortedColumnIndex;
            }

            set
            {
                m_sortedColumnIndex = value;
            }
        }

        public SortOrder SortOrder
        {
            get
            {
                return m_sortOrder;
            }

            set
            {
                m_sortOrder = value;
            }
        }

        public SelectedCellsClass SelectedCells
        {
            get
            {
                return m_selectedCells;
            }

            set
            {
                m_selectedCells = value;
            }
        }
    }
}
