/*
 * Holds the settings and results of one calibration: input, cost-object and target names, an
 * optional tolerance and iteration count, per-row status codes with descriptions, and a grid
 * table. SetDefault restores the blank state. Copy builds a duplicate that shares none of these
 * with the source. ParseDataGridTable refills the grid from a spreadsheet range.
 */
using SpreadsheetGear;
using SpreadsheetGear.Data;
using System;
using System.Collections.Generic;
using System.Data;
using System.Windows.Forms;

namespace EvroRix
{
    public class FindingCalibrationContent
    {
        private string m_inputName = String.Empty;
        private string m_costObjectName = String.Empty;
        private string m_targetName = String.Empty;
        /// <summary>
        /// Null means no tolerance has been entered. m_iterations below uses null the same way.
        /// </summary>
        private double? m_tolerance = null;
        private double? m_iterations = null;
        /// <summary>
        /// Keyed by row name. SetDefault leaves this dictionary as it is, so statuses survive a
        /// reset while their descriptions do not.
        /// </summary>
        private Dictionary<string, GlobalDefinitions.CalibrationStatus> m_rowToStatus = new Dictionary<string, GlobalDefinitions.CalibrationStatus>();
        private Dictionary<string, string> m_rowToStatusDesc = new Dictionary<string, string>();
        private DataTable m_dataGridDataTable = null;

        public FindingCalibrationContent()
        {
            SetDefault();
        }

        /// <summary>
        /// The constructor calls this, and callers can use it to reset an instance in place. It
        /// replaces the description dictionary and the grid table with new empty ones instead of
        /// clearing them, so objects handed out earlier through the properties keep their old
        /// contents.
        /// </summary>
        public void SetDefault()
        {
            m_inputName = "";
            m_costObjectName = "";
            m_targetName = "";
            m_tolerance = null;
            m_iterations = null;
            m_rowToStatusDesc = new Dictionary<string, string>();
            m_dataGridDataTable = new DataTable();
        }

        public string InputName
        {
            get
            {
                return m_inputName;
            }
            set
            {
                m_inputName = value;
            }
        }
        public string CostObjectName
        {
            get
            {
                return m_costObjectName;
            }
            set
            {
                m_costObjectName = value;
            }
        }
        public string TargetName
        {
            get
            {
                return m_targetName;
            }
            set
            {
                m_targetName = value;
            }
        }
        public double? Tolerance
        {
            get
            {
                return m_tolerance;
            }
            set
            {
                m_tolerance = value;
            }
        }
        public double? Iterations
        {
            get
            {
                return m_iterations;
            }
            set
            {
                m_iterations = value;
            }
        }
        /// <summary>
        /// The setter stores the given dictionary itself, so later changes made by the caller show
        /// up here.
        /// </summary>
        public Dictionary<string, GlobalDefinitions.CalibrationStatus> DataCalibrationStatus
        {
            get
            {
                return m_rowToStatus;
            }
            set
            {
                m_rowToStatus = value;
            }
        }
        public Dictionary<string, string> DataCalibrationStatusDesc
        {
            get
            {
                return m_rowToStatusDesc;
            }
            set
            {
                m_rowToStatusDesc = value;
            }
        }
        public DataTable DataGridDataTable
        {
            get
            {
                return m_dataGridDataTable;
            }
            set
            {
                m_dataGridDataTable = value;
            }
        }

        /// <summary>
        /// The new instance starts with empty dictionaries from its constructor, so these Add calls
        /// cannot hit a duplicate key. Copying the entries one by one gives the copy its own
        /// dictionaries, and DataTable.Copy duplicates both the schema and the rows.
        /// </summary>
        public FindingCalibrationContent Copy()
        {
            FindingCalibrationContent copy = new FindingCalibrationContent();
            copy.m_costObjectName = this.m_costObjectName;
            copy.m_inputName = this.m_inputName;
            copy.m_targetName = this.m_targetName;
            copy.m_tolerance = this.m_tolerance;
            copy.m_iterations = this.m_iterations;
            foreach(var pair in this.m_rowToStatus)
            {
                copy.m_rowToStatus.Add(pair.Key, pair.Value);
            }
            foreach (var pair in this.m_rowToStatusDesc)
            {
                copy.m_rowToStatusDesc.Add(pair.Key, pair.Value);
            }
            copy.DataGridDataTable = this.m_dataGridDataTable.Copy();
            return copy;
        }

        /// <summary>
        /// A null range, or a range that yields no tables, leaves the current grid untouched. Cells
        /// are read as formatted text, so numbers arrive as displayed strings. Only the first table
        /// is used, after GlobalDefinitions.GetAdjustedDataTable reshapes it.
        /// </summary>
        private void ParseDataGridTable(SpreadsheetGear.IRange range)
        {
            if (range == null)
            {
                return;
            }
            DataSet dataSet = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);
            if (dataSet == null || dataSet.Tables.Count == 0)
            {
                return;
            }
            // The old table's rows are emptied before the field points at the new table, so anyone
            // still holding the old table sees it empty.
            m_dataGridDataTable.Clear();
            DataTable dataTable = dataSet.Tables[0];
            m_dataGridDataTable = GlobalDefinitions.GetAdjustedDataTable(dataTable);
        }
    }
}
