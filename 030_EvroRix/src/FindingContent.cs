/*
 * Holds one finding's definition and results: its identity, the driving column, kind and method,
 * and the best estimate with its regression or distribution statistics. It also holds nested
 * equation, correlation and regression objects, generated tables, and the selection and sort state
 * of data grids so the inputs can be relaunched. Content is loaded by FromXML, which reads a
 * finding node's attributes and then companion files in the finding folder, by FromExcelWorksheet,
 * which walks workbook defined names, or by FillDataGridViewControl, which captures a live grid.
 * ToExcelWorksheet writes each section under a defined name built by
 * GlobalDefinitions.GetDefinedName, and FromExcelWorksheet matches the same names to route each
 * range to its parser. Several loaders also fill the owning Finding, but only the parts that are
 * still empty there, and SetDefault resets every field at construction and at the start of
 * FromXML.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Windows.Forms;
using System.Xml;

namespace EvroRix
{
    /// <summary>
    /// Represents the definition/input for a specific finding
    /// </summary>
    public class FindingContent
    {
        #region FIELDS

        /// <summary>
        /// IsDefault looks only at this field; the constructor gives it a fresh Guid, and FromXML
        /// and ParseDefinition may later replace it.
        /// </summary>
        private System.Guid m_id = System.Guid.Empty;                           // unique id
        private System.Guid m_findingId = System.Guid.Empty;                    // foreign key that associates it to a specific finding
        private String m_name = String.Empty;                                   // unique name of the finding
        private String m_columnName = String.Empty;                             // the chosen variable field that drives the finding

        private GlobalDefinitions.Kind m_kind = GlobalDefinitions.Kind.Undefined;  // "Static", "Distribution" or "Not-a-Number"

        private Double? m_value = null;                                         // best estimate (i.e., Average, Correlation Equation)
        private String m_method = String.Empty;                                 // Static: user-entered, multi-chart, single kpi, group by, equation, formula; Correlation: regression or gss correlations; Distribution: kpi
        /// <summary>
        /// FromXML keeps the raw attribute here and also hands it to ControlsFromXMLString, which
        /// rebuilds the control dictionary from it.
        /// </summary>
        private String m_methodData = String.Empty;                             // userControlXmlString (static values, equation inputs or disqualifed values per control)

        private String m_groupName = String.Empty;                              // for findingsets;  used for correlations
        private String m_type = String.Empty;                                   // the type of linear/quadratic/exponential regression, distribution/number	
        private Double? m_rSquare = null;                                       // "Regression", "Distribution";  r square
        private Double? m_stdEOrStdD = null;                                    // "Regression", "Distribution";  standard error / standard deviaiton
        private Guid m_transactionId = System.Guid.Empty;                       // the selected/default Id in the Updating/Refitting

        private Double? m_optimistic = null;                                    // "Distribution";  bl - 1stdv, no less than 0
        private Double? m_pessimistic = null;                                   // "Distribution";  bl + 1stdv

        private GlobalDefinitions.Equation m_equation = null;                   // derived from distribution engine, regression/gss correlation engine
        private DataTable m_distributionDataTable = null;                       // the generated distribution data in synhesis panel     
        private DataTable m_costObjectDataTable = null;                         // cost object data for Refit Form

        /// <summary>
        /// These three nested objects are created once here; SetDefault resets them in place
        /// instead of replacing them, while m_equation is replaced by a new instance.
        /// </summary>
        private GlobalDefinitions.Correlation m_correlation =
            new GlobalDefinitions.Correlation();                                // For TreeChart Correlationn Association

        /// <summary>
        /// Keyed by control name and filled with Dictionary.Add in every loader, so adding a second
        /// control under an existing name throws ArgumentException.
        /// </summary>
        private Dictionary<String, DataGridViewControl> m_dataGridViewControlDict =
            new Dictionary<String, DataGridViewControl>();                          // name-value pair of a control from synthesis window (for relaunching inputs)

        private GlobalDefinitions.RegressionEquation m_regressionEquation =
            new GlobalDefinitions.RegressionEquation();                             // For Updating/Refitting Regression

        private UpdateValidation m_updateValidation = new UpdateValidation();   // for Updating/Refitting

        #endregion

        #region CONSTRUCTOR

        /// <summary>
        /// ctor requires the foriegn key, FindingId
        /// </summary>
        /// <param name="findingId"></param>
        public FindingContent(Guid findingId)
        {
            // SetDefault runs first so the tables and equation exist before use; it clears both
            // ids, which the next two lines then set.
            SetDefault();

            m_id = Guid.NewGuid();
            m_findingId = findingId;
        }

        /// <summary>
        /// set all fields to their default values
        /// </summary>
        public void SetDefault()
        {
            m_id = Guid.Empty;
            m_findingId = Guid.Empty;
            m_name = "";
            m_columnName = "";
            m_kind = GlobalDefinitions.Kind.Undefined;
            m_value = null;
            m_method = "";
            m_methodData = "";
            m_groupName = "";
            m_type = "";
            m_rSquare = null;
            m_stdEOrStdD = null;
            m_transactionId = Guid.Empty;
            m_optimistic = null;
            m_pessimistic = null;
            // Both tables are fresh empty instances rather than null; assigning the field directly
            // bypasses the CostObjectDataTable setter, so the table is not renamed here.
            m_distributionDataTable = new DataTable();
            m_costObjectDataTable = new DataTable();

            m_dataGridViewControlDict.Clear();
            m_correlation.SetDefault();
            m_regressionEquation.SetDefault();
            m_equation = new GlobalDefinitions.Equation();
            m_updateValidation.Clear();
        }

        /// <summary>
        /// test whether the content is in the default state
        /// </summary>
        /// <returns></returns>
        public bool IsDefault()
        {
            // Only the id is checked, so a content whose id was cleared counts as default whatever
            // its other fields hold; a newly constructed instance is not default because the
            // constructor assigns a new Guid.
            if (m_id == Guid.Empty)
            {
                return true;
            }
            return false;
        }

        #endregion

        #region PROPERTIES

        public Guid Id
        {
            get { return m_id; }
            set { m_id = value; }
        }

        public Guid FindingId
        {
            get { return m_findingId; }
            set { m_findingId = value; }
        }

        public Guid TransactionId
        {
            get { return m_transactionId; }
            set { m_transactionId = value; }
        }

        public String Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        public String ColumnName
        {
            get { return m_columnName; }
            set { m_columnName = value; }
        }

        public GlobalDefinitions.Kind Kind
        {
            get { return m_kind; }
            set { m_kind = value; }
        }

        public Double? Value
        {
            get { return m_value; }
            set { m_value = value; }
        }

        public String Method
        {
            get { return m_method; }
            set { m_method = value; }
        }

        public String MethodData
        {
            get { return m_methodData; }
            set { m_methodData = value; }
        }

        public String GroupName
        {
            get { return m_groupName; }
            set { m_groupName = value; }
        }

        public String Type
        {
            get { return m_type; }
            set { m_type = value; }
        }

        public Double? RSquare
        {
            get { return m_rSquare; }
            set { m_rSquare = value; }
        }

        public Double? StdEOrStdD
        {
            get { return m_stdEOrStdD; }
            set { m_stdEOrStdD = value; }
        }

        public Double? Optimistic
        {
            get { return m_optimistic; }
            set { m_optimistic = value; }
        }

        public Double? Pessimistic
        {
            get { return m_pessimistic; }
            set { m_pessimistic = value; }
        }

        public GlobalDefinitions.Equation Equation
        {
            get { return m_equation; }
            set { m_equation = value; }
        }

        public DataTable DistributionDataTable
        {
            get { return m_distributionDataTable; }
            set { m_distributionDataTable = value; }
        }

        public DataTable CostObjectDataTable
        {
            get { return m_costObjectDataTable; }
            set
            {
                m_costObjectDataTable = value;

                // A non-null table is renamed so every table stored through this setter carries
                // the same TableName; null is stored as given.
                if (m_costObjectDataTable != null)
                {
                    m_costObjectDataTable.TableName = "Cost Objects";
                }
            }
        }

        public Dictionary<String, DataGridViewControl> DataGridViewControlDict
        {
            get { return m_dataGridViewControlDict; }
            set { m_dataGridViewControlDict = value; }
        }

        public GlobalDefinitions.Correlation Correlation
        {
            get { return m_correlation; }
            set { m_correlation = value; }
        }

        public GlobalDefinitions.RegressionEquation RegressionEquation
        {
            get { return m_regressionEquation; }
            set { m_regressionEquation = value; }
        }

        public UpdateValidation UpdateValidation
        {
            get { return m_updateValidation; }
            set { m_updateValidation = value; }
        }

        #endregion

        #region PUBLIC FUNCTIONS

        /// <summary>
        /// makes a deep copy this finding content
        /// </summary>
        /// <returns></returns>
        public FindingContent Copy()
        {
            // The constructor assigns a new Id, which the following assignments overwrite, so the
            // copy ends up with the same Id and FindingId as this instance.
            FindingContent content = new FindingContent(m_findingId);

            content.TransactionId = m_transactionId;
            content.Id = m_id;
            content.Name = m_name;
            content.ColumnName = m_columnName;
            content.Kind = m_kind;
            content.Value = m_value;
            content.Method = m_method;
            content.MethodData = m_methodData;
            content.GroupName = m_groupName;
            content.Type = m_type;
            content.RSquare = m_rSquare;
            content.StdEOrStdD = m_stdEOrStdD;
            content.Optimistic = m_optimistic;
            content.Pessimistic = m_pessimistic;
            content.TransactionId = m_transactionId;
            // DataTable.Copy duplicates structure and rows, so edits to the copy's tables do not
            // reach this instance; the cost object table also passes through the setter and is
            // renamed.
            content.DistributionDataTable = m_distributionDataTable == null ? null : m_distributionDataTable.Copy();
            content.CostObjectDataTable = m_costObjectDataTable == null ? null : m_costObjectDataTable.Copy();
            content.Correlation = m_correlation.Copy();
            content.RegressionEquation = m_regressionEquation.Copy();

            // Each grid control is rebuilt as a new object with the same name and sort state; its
            // selected-cell entries are appended from the source list with AddRange.
            foreach (KeyValuePair<String,DataGridViewControl> kv in m_dataGridViewControlDict)
            {
                String kvKey = kv.Key;
                DataGridViewControl c = new DataGridViewControl();
                c.Name = kv.Value.Name;
                c.SortedColumnIndex = kv.Value.SortedColumnIndex;
                c.SortOrder = kv.Value.SortOrder;
                c.SelectedCells.SelectedCellList.AddRange(kv.Value.SelectedCells.SelectedCellList);

                content.DataGridViewControlDict.Add(kvKey, c);
            }

            content.Equation = m_equation.Copy();
            // The copy's UpdateValidation instance, already cleared by its SetDefault, takes its
            // state from this one instead of being replaced.
            content.UpdateValidation.Copy(m_updateValidation);

            return content;
        }

        /// <summary>
        /// retrieves data from selected cells, converts it into a dictionary and save into content
        /// </summary>
        /// <param name="dgv"></param>
        public void FillDataGridViewControl(DataGridView dgv, Dictionary<int, SortOrder> sortColumns)
        {
            // Builds one control record from the grid and stores it under the grid's Name;
            // sortColumns maps a column index to its sort order.
            DataGridViewControl c = new DataGridViewControl();
            c.Name = dgv.Name;

            // make a list of selected cell colmmns
            // if it is a single column and complete rows, than it is the whole column and 
            // no need to remember since this mean the entire column must be selected along with the sortcolumn
            Boolean isFullColumn = false;
            // Gets one entry per selected cell, so a column index repeats once for each selected
            // cell in that column.
            List<int> selectedCellColumns = new List<int>();

            foreach (DataGridViewCell cell in dgv.SelectedCells)
            {
                selectedCellColumns.Add(cell.ColumnIndex);
            }

            // A selection counts as a full column when all cells are in one column, there are as
            // many cells as grid rows, and that column is a sort column. Example: 12 rows with all
            // 12 cells of column 4 selected and sortColumns {4: Ascending} gives a full column, so
            // no cells are stored; selecting 11 of them, or a column not in sortColumns, stores
            // every cell. An empty selection has no distinct column and is not full.
            if (selectedCellColumns.Distinct().ToList().Count == 1 && selectedCellColumns.Count == dgv.Rows.Count && sortColumns.ContainsKey(selectedCellColumns[0]))
            {
                isFullColumn = true;
            }

            // For a full column the stored sort column already identifies the selection, so the
            // cell list stays empty.
            if (!isFullColumn)
            {
                foreach (DataGridViewCell cell in dgv.SelectedCells)
                {
                    DataGridViewControl.SelectedCellClass s = new DataGridViewControl.SelectedCellClass();
                    s.RowIndex = cell.RowIndex;
                    s.ColumnIndex = cell.ColumnIndex;

                    c.SelectedCells.SelectedCellList.Add(s);
                }
            }

            // Sort state is stored only when exactly one column is sorted; with none or several,
            // the control keeps its default SortedColumnIndex and SortOrder.
            if (sortColumns != null && sortColumns.Count == 1)
            {
                c.SortedColumnIndex = sortColumns.Keys.First();
                c.SortOrder = sortColumns[c.SortedColumnIndex];
            }

            // Dictionary.Add throws if a control with this grid's name is already stored, so the
            // dictionary must not already hold an entry for this grid.
            m_dataGridViewControlDict.Add(c.Name, c);
        }

        /// <summary>
        /// store the finding content to excel in a single range
        /// </summary>
        /// <param name="worksheet"></param>
        /// <param name="findingNumber"></param>
        /// <param name="forCalibrationRun"></param>
        public void ToExcelWorksheet(SpreadsheetGear.IWorksheet worksheet, int findingNumber, bool forCalibrationRun, List<String> calibratedColNames)
        {
            // The sheet takes the finding number, for example FindingContent_3, before any defined
            // name is created; every section name is produced by GetDefinedName from this
            // worksheet, and FromExcelWorksheet rebuilds the names the same way to find each
            // section.
            worksheet.Name = "FindingContent_" + findingNumber.ToString();
            SpreadsheetGear.INames wbNames = worksheet.Workbook.Names;

            worksheet.Cells["A1"].Value = "Definition";
            worksheet.Cells["A1"].Font.Bold = true;
            SpreadsheetGear.IRange range_Definition = worksheet.Cells["A2"];
            // Written without headers, so each row is a name in the first column and its value in
            // the second, the layout ParseDefinition reads back by position.
            range_Definition.CopyFromDataTable(CreateDefinitionDataTable(), SpreadsheetGear.Data.SetDataFlags.NoColumnHeaders);
            wbNames.Add(GlobalDefinitions.GetDefinedName(worksheet, "Definition"),
                GlobalDefinitions.GetDefineNameString(range_Definition));

            String curCellStr = String.Empty;

            #region EQUATION

            // Each section follows one pattern: a bold title at the cell GetNextACellString
            // returns with an offset of 2, the body at the cell it returns with an offset of 1,
            // and a workbook name pointing at the body's anchor range. These fields are created by
            // SetDefault and the initializers, so the check only skips a section after a setter
            // stored null.
            if (m_equation != null)
            {
                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 2);
                worksheet.Cells[curCellStr].Value = "Equation";
                worksheet.Cells[curCellStr].Font.Bold = true;

                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 1);
                range_Definition = worksheet.Cells[curCellStr];
                m_equation.ToExcelWorksheet(range_Definition);

                wbNames.Add(GlobalDefinitions.GetDefinedName(worksheet, "Equation"),
                    GlobalDefinitions.GetDefineNameString(range_Definition));
            }

            #endregion

            #region CORRELATION

            if (m_correlation != null)
            {
                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 2);
                worksheet.Cells[curCellStr].Value = "Correlation";
                worksheet.Cells[curCellStr].Font.Bold = true;

                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 1);
                range_Definition = worksheet.Cells[curCellStr];
                m_correlation.ToExcelWorksheet(range_Definition);

                wbNames.Add(GlobalDefinitions.GetDefinedName(worksheet, "Correlation"),
                    GlobalDefinitions.GetDefineNameString(range_Definition));
            }

            #endregion

            #region REGRESSION EQUATION

            if (m_regressionEquation != null)
            {
                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 2);
                worksheet.Cells[curCellStr].Value = "RegressionEquation";
                worksheet.Cells[curCellStr].Font.Bold = true;

                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 1);
                range_Definition = worksheet.Cells[curCellStr];
                m_regressionEquation.ToExcelWorksheet(range_Definition);

                wbNames.Add(GlobalDefinitions.GetDefinedName(worksheet, "RegressionEquation"),
                    GlobalDefinitions.GetDefineNameString(range_Definition));
            }

            #endregion

            #region DISTRIBUTION

            // The Distribution title and name are added even when the table is null, so the
            // section always exists; the table is written with its column headers, unlike the
            // definition block.
            curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 2);
            worksheet.Cells[curCellStr].Value = "Distribution";
            worksheet.Cells[curCellStr].Font.Bold = true;

            curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 1);
            range_Definition = worksheet.Cells[curCellStr];
            if (m_distributionDataTable != null)
            {
                range_Definition.CopyFromDataTable(m_distributionDataTable, SpreadsheetGear.Data.SetDataFlags.None);
            }

            wbNames.Add(GlobalDefinitions.GetDefinedName(worksheet, "Distribution"),
                GlobalDefinitions.GetDefineNameString(range_Definition));

            #endregion

            #region CONTROLS

            if (m_dataGridViewControlDict != null)
            {
                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 2);
                worksheet.Cells[curCellStr].Value = "Controls";
                worksheet.Cells[curCellStr].Font.Bold = true;

                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 1);
                range_Definition = worksheet.Cells[curCellStr];

                // Each control becomes a run of name/value rows: Control.Name, Control.Type, a
                // SelectedCell.RowIndex row then a SelectedCell.ColumnIndex row per cell, then
                // SortedColumnIndex and SortOrder. ParseControls depends on this order. Example: a
                // grid with cells (0,2) and (1,2), sorted on column 2 ascending, gives eight rows.
                DataTable tmpDataTable = GlobalDefinitions.CreateNameValueDataTable();
                foreach (KeyValuePair<String, DataGridViewControl> kv in m_dataGridViewControlDict)
                {
                    DataGridViewControl c = kv.Value;
                    tmpDataTable.Rows.Add(new object[] { "Control.Name", c.Name });
                    tmpDataTable.Rows.Add(new object[] { "Control.Type", "DataGridView" });

                    foreach (DataGridViewControl.SelectedCellClass s in c.SelectedCells.SelectedCellList)
                    {
                        // Invariant culture keeps the indexes free of locale formatting so
                        // Convert.ToInt32 can read them back.
                        tmpDataTable.Rows.Add(new object[] { "SelectedCell.RowIndex", s.RowIndex.ToString(System.Globalization.CultureInfo.InvariantCulture) });
                        tmpDataTable.Rows.Add(new object[] { "SelectedCell.ColumnIndex", s.ColumnIndex.ToString(System.Globalization.CultureInfo.InvariantCulture) });
                    }

                    tmpDataTable.Rows.Add(new object[] { "SortedColumnIndex", c.SortedColumnIndex.ToString(System.Globalization.CultureInfo.InvariantCulture) });
                    tmpDataTable.Rows.Add(new object[] { "SortOrder", c.SortOrder.ToString() });
                }

                range_Definition.CopyFromDataTable(tmpDataTable, SpreadsheetGear.Data.SetDataFlags.None);

                wbNames.Add(GlobalDefinitions.GetDefinedName(worksheet, "Controls"),
                    GlobalDefinitions.GetDefineNameString(range_Definition));
            }

            #endregion

            #region CALIBRATIONS

            // The calibration and status sections appear only when at least one calibrated column
            // name is passed.
            if (calibratedColNames.Count > 0)
            {
                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 2);
                worksheet.Cells[curCellStr].Value = "Calibrations";
                worksheet.Cells[curCellStr].Font.Bold = true;

                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 1);
                range_Definition = worksheet.Cells[curCellStr];

                DataTable calibrationsDataTable = GlobalDefinitions.CreateCalibrationsDataTable();
                foreach (String s in calibratedColNames)
                {
                    // Reversing the name and finding the first "(" locates the last "(" of the
                    // original, and everything before it is kept. Example: "Cost (Calibrated)"
                    // gives "Cost " with its trailing space; a name without "(" makes IndexOf
                    // return -1, so Substring(0) keeps the whole name.
                    String reverse = new string(s.Reverse().ToArray());
                    int reverseIndex = reverse.IndexOf("(");
                    String actualColumnHeader = new string(reverse.Substring(reverseIndex + 1).Reverse().ToArray());

                    // Columns the calibration form has no content for are skipped, so the table
                    // can hold fewer rows than calibratedColNames.
                    FindingCalibrationContent content = ApplicationSpace.CalibrateFindingsForm.CalibrationContent(actualColumnHeader);
                    if (content != null)
                    {
                        calibrationsDataTable.Rows.Add(new object[] 
                        {actualColumnHeader, content.CostObjectName, content.InputName, content.TargetName, content.Tolerance.ToString(), content.Iterations.ToString()} );
                    }
                }

                range_Definition.CopyFromDataTable(calibrationsDataTable, SpreadsheetGear.Data.SetDataFlags.None);

                wbNames.Add(GlobalDefinitions.GetDefinedName(worksheet, "Calibrations"),
                    GlobalDefinitions.GetDefineNameString(range_Definition));
            }

            #endregion

            #region CALIBRATION STATUS

            if (calibratedColNames.Count > 0)
            {
                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 2);
                worksheet.Cells[curCellStr].Value = "CalibrationStatus";
                worksheet.Cells[curCellStr].Font.Bold = true;

                curCellStr = GlobalDefinitions.GetNextACellString(worksheet, 1);
                range_Definition = worksheet.Cells[curCellStr];

                // The calibration form writes its own status layout into this range; this method
                // only places the title and registers the name.
                ApplicationSpace.CalibrateFindingsForm.CalibStatusToExcelWorksheet(range_Definition);
                wbNames.Add(GlobalDefinitions.GetDefinedName(worksheet, "CalibrationStatus"),
                    GlobalDefinitions.GetDefineNameString(range_Definition));
            }

            #endregion
        }

        /// <summary>
        /// Retrieve finding content from excel worksheet
        /// </summary>
        /// <param name="worksheet"></param>
        public void FromExcelWorksheet(SpreadsheetGear.IWorksheet worksheet, Finding finding)
        {
            // Every workbook name is compared against the names built for this worksheet, and each
            // match is handed to the parser for that section; names that match none are ignored.
            SpreadsheetGear.INames wbNames = worksheet.Workbook.Names;
            // Stays -1 unless a CalibrationStatus name is found.
            int calibrationStatusIndex = -1;

            foreach (SpreadsheetGear.IName name in wbNames)
            {
                SpreadsheetGear.IRange curRange = name.RefersToRange;

                if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "Definition"))
                {
                    ParseDefinition(curRange);
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "FilterConditions"))
                {
                    // Filter conditions, property data and grid data belong to the Finding and are
                    // loaded only when the Finding has none yet, so data already there is kept.
                    if (finding.FilterConditions.IsEmptyCondition())
                    {
                        finding.FilterConditions.FromExcelWorksheet(curRange);
                    }
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "Equation"))
                {
                    m_equation.FromExcelWorksheet(curRange);
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "Correlation"))
                {
                    m_correlation.FromExcelWorksheet(curRange);
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "RegressionEquation"))
                {
                    m_regressionEquation.FromExcelWorksheet(curRange);
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "Property"))
                {
                    if (finding.IsDataTableEmpty(finding.PropertyDataTable))
                    {
                        Finding.ParsePropertyTable(curRange, finding);
                    }
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "DataGrid"))
                {
                    if (finding.IsDataTableEmpty(finding.DataGridDataTable))
                    {
                        Finding.ParseDataGridTable(curRange, finding);
                        // Observations follows the row count of the table just parsed.
                        finding.Observations = finding.DataGridDataTable.Rows.Count;
                    }
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "Distribution"))
                {
                    ParseDistributionTable(curRange);
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "Controls"))
                {
                    ParseControls(curRange);
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "Calibrations"))
                {
                    ApplicationSpace.CalibrateFindingsForm.FromExcelWorksheet(curRange);
                }
                else if (name.Name == GlobalDefinitions.GetDefinedName(worksheet, "CalibrationStatus"))
                {
                    // Only the index is kept, so the status is applied after the loop, once the
                    // Calibrations section has been read, whatever order the names come in.
                    calibrationStatusIndex = name.Index;
                }
            }

            if (calibrationStatusIndex != -1)
            {
                ApplicationSpace.CalibrateFindingsForm.StatusFromExcelWorksheet(wbNames[calibrationStatusIndex].RefersToRange);
            }

            #region For V15/16

            // When no control records were loaded and the method is empty or Distribution, two
            // records are built from the data: a selection of the driving column in the main grid
            // and, when it can be found, the statistic row in the distribution statistics grid.
            if (m_dataGridViewControlDict.Count == 0)
            {
                if (m_method == String.Empty || m_method == "Distribution")
                {
                    DataTable tmpDt = finding.DataGridDataTable.Copy();
                    // Each column is renamed to the property part
                    // GlobalDefinitions.ParseColumnName extracts, unless a column with that name
                    // already exists, since DataTable column names must be unique within the
                    // table.
                    foreach (DataColumn dc in tmpDt.Columns)
                    {
                        GlobalDefinitions.ColumnHeaderParse colHeaderParse = GlobalDefinitions.ParseColumnName(dc.ColumnName);

                        if (!tmpDt.Columns.Contains(colHeaderParse.PropertyName))
                        {
                            dc.ColumnName = colHeaderParse.PropertyName;
                        }
                    }

                    String controlName = ApplicationSpace.MainDataGridUserControl.GetDataGridView().Name;
                    DataGridViewControl c = new DataGridViewControl();
                    c.Name = controlName;

                    DataGridViewControl.SelectedCellClass p = new DataGridViewControl.SelectedCellClass();
                    p.RowIndex = 0;
                    // IndexOf returns -1 when m_columnName matches no column of the renamed copy.
                    p.ColumnIndex = tmpDt.Columns.IndexOf(m_columnName);
                    c.SelectedCells.SelectedCellList.Add(p);
                    m_dataGridViewControlDict.Add(controlName, c);

                    controlName = ApplicationSpace.DistributionFinderUserControl.GetStatisticsDataGridView().Name;
                    DataGridViewControl distC = new DataGridViewControl();
                    distC.Name = controlName;

                    DataTable tmp = ApplicationSpace.Workspace.DistributionEngine.GenerateDistributionStatisticsTable(tmpDt, m_columnName);
                    // The statistic named by m_type is looked up in the Statistics column; single
                    // quotes are doubled because DataTable.Select takes a filter expression in
                    // which a quote would end the string literal. A null type is treated as an
                    // empty string.
                    DataRow[] r = tmp.Select("[Statistics] = '" + (m_type ?? String.Empty).Replace("'", "''") + "'");
                    // The statistics record is added only for exactly one match; with none or
                    // several, only the main grid record remains.
                    if (r.Length == 1)
                    {
                        DataGridViewControl.SelectedCellClass s = new DataGridViewControl.SelectedCellClass();
                        s.RowIndex = tmp.Rows.IndexOf(r[0]);
                        s.ColumnIndex = tmp.Columns.IndexOf("Data");
                        distC.SelectedCells.SelectedCellList.Add(s);

                        m_dataGridViewControlDict.Add(controlName, distC);
                    }
                }
            }

            #endregion
        }

        /// <summary>
        /// generates the input-grids from xml strings
        /// </summary>
        /// <param name="xmlString"></param>
        public void ControlsFromXMLString(String xmlString)
        {
            // A null or empty string leaves the control dictionary unchanged.
            if (String.IsNullOrEmpty(xmlString))
            {
                return;
            }

            String tempPath = "";
            XmlDocument doc = new XmlDocument();

            try
            {
                // The stored markup may hold its angle brackets as &lt; and &gt; entities; only
                // these two are turned back into characters before parsing.
                xmlString = xmlString.Replace("&lt;", "<").Replace("&gt;", ">");

                tempPath = GlobalDefinitions.GetTempPath() + "tempControls.xml";
                // The parsed document is saved to a temporary file and loaded again from it, then
                // its root Controls element is handed to ReadControls.
                doc.LoadXml(xmlString);
                doc.Save(tempPath);

                doc.Load(tempPath);
                XmlNode controlsNode = doc.SelectSingleNode("Controls");

                ReadControls(controlsNode);
            }
            catch (Exception e)
            {
                // Any parse or read failure, including a duplicate control name, is shown in a
                // message box instead of propagating, and controls added before the failure stay
                // in the dictionary.
                ApplicationSpace.EvroRixMessageBox.Show(e.Message, "FilterConditions From String Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
            finally
            {
                // The temporary file is removed on both success and failure; while tempPath is
                // still empty, File.Exists returns false.
                if (System.IO.File.Exists(tempPath))
                {
                    System.IO.File.Delete(tempPath);
                }
            }
        }

        /// <summary>
        /// retrieves data from the finding.xml file within the finding folder
        /// </summary>
        /// <param name="findingNode"></param>
        /// <param name="findingFolderPath"></param>
        public void FromXML(XmlNode findingNode, String findingFolderPath, Finding finding)
        {
            // Starts from defaults, so a null node leaves an empty id and IsDefault returns true.
            SetDefault();

            if (findingNode == null)
            {
                return;
            }

            // A GroupName attribute that parses as a Guid becomes the Id. Otherwise the Id
            // attribute is used and GroupName is kept as text; Id must then hold a valid Guid,
            // because Guid.Parse throws on anything else.
            String attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "GroupName");
            if (Guid.TryParse(attrValue, out m_id))
            {
                m_id = Guid.Parse(attrValue);
            }
            else
            {
                // supports versions 15.1
                attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "Id");
                m_id = Guid.Parse(attrValue);

                // supports versions 15.1
                attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "GroupName");
                if (attrValue != null)
                {
                    m_groupName = attrValue;
                }
            }

            // A missing attribute reads as null and the field keeps its SetDefault value; no
            // attribute here sets Kind or the optimistic and pessimistic values.
            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "Name");
            if (attrValue != null)
            {
                m_name = attrValue;
            }

            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "ColumnName");
            if (attrValue != null)
            {
                m_columnName = attrValue;
            }

            // supports versions 15.0
            if (finding.Description == String.Empty)
            {
                // The Description attribute is copied into the Finding only when its description
                // is still empty.
                attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "Description");
                if (attrValue != null)
                {
                    finding.Description = attrValue;
                }
            }

            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "Value");
            if (attrValue != null)
            {
                // Numbers are stored in invariant culture, so they parse the same under any
                // locale.
                m_value = GlobalDefinitions.ConvertStringToNullableDouble(attrValue, CultureInfo.InvariantCulture);
            }

            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "Method");
            if (attrValue != null)
            {
                m_method = attrValue;
            }

            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "Type");
            if (attrValue != null)
            {
                m_type = attrValue;
            }

            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "RSquare");
            if (attrValue != null)
            {
                m_rSquare = GlobalDefinitions.ConvertStringToNullableDouble(attrValue, CultureInfo.InvariantCulture);
            }

            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "StandardError");
            if (attrValue != null)
            {
                m_stdEOrStdD = GlobalDefinitions.ConvertStringToNullableDouble(attrValue, CultureInfo.InvariantCulture);
            }

            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "MethodData");
            if (attrValue != null)
            {
                m_methodData = attrValue;
                String innerXml = attrValue;
                // The raw string is kept in m_methodData and also parsed into control records;
                // since SetDefault cleared the dictionary, these are the only records afterwards.
                ControlsFromXMLString(innerXml);
            }

            // supports versions 15.1
            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "FilterConditions");
            if (attrValue != null)
            {
                String filterConditionString = attrValue.ToString();

                // As with the Excel path, filter conditions already present on the Finding are not
                // overwritten.
                if (finding.FilterConditions.IsEmptyCondition())
                {
                    finding.FilterConditions.FromXMLString(filterConditionString);
                }
            }

            attrValue = GlobalDefinitions.GetAttributeValue(findingNode, "Equation");
            if (attrValue != null)
            {
                String equationString = attrValue.ToString();
                m_equation.FromXMLString(equationString);
            }

            String corrFile = GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.Correlation);
            String regFile = GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.RegressionEquation);
            String propFile = GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.PropertyDataCSV);
            String dataFile = GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.DataGridDataCSV);
            String distFile = GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.DistributionDataCSV);
            String costFile = GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.CostObjectData);

            // Each companion path is formed by concatenating the folder path and the file name
            // from GetKBControlFileName, with no separator inserted.
            String corrFilePath = findingFolderPath + corrFile;
            String regFilePath = findingFolderPath + regFile;
            String propFilePath = findingFolderPath + propFile;
            String dataFilePath = findingFolderPath + dataFile;
            String distFilePath = findingFolderPath + distFile;
            String costFilePath = findingFolderPath + costFile;

            m_correlation.FromXMLFile(corrFilePath);
            m_regressionEquation.FromXMLFile(regFilePath);

            // Property and grid data are loaded only into an empty Finding table; the CSV file is
            // tried first, and the Excel file only when the CSV result is still empty.
            if (finding.IsDataTableEmpty(finding.PropertyDataTable))
            {
                finding.PropertyDataTable = ApplicationSpace.Workspace.TempEvroRixFile.CSVFileToDataTable(propFilePath);
                if (finding.IsDataTableEmpty(finding.PropertyDataTable))
                {
                    propFilePath = findingFolderPath + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.PropertyDataEXCEL);
                    finding.PropertyDataTable = ApplicationSpace.Workspace.TempEvroRixFile.ExcelFileToDataTable(propFilePath);
                }
            }

            if (finding.IsDataTableEmpty(finding.DataGridDataTable))
            {
                finding.DataGridDataTable = ApplicationSpace.Workspace.TempEvroRixFile.CSVFileToDataTable(dataFilePath);
                if (finding.IsDataTableEmpty(finding.DataGridDataTable))
                {
                    dataFilePath = findingFolderPath + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.DataGridDataEXCEL);
                    finding.DataGridDataTable = ApplicationSpace.Workspace.TempEvroRixFile.ExcelFileToDataTable(dataFilePath);
                }

                finding.Observations = finding.DataGridDataTable.Rows.Count;
            }

            // Unlike the Finding tables, the distribution table falls back to the Excel file only
            // when the CSV read returns null, not when it returns an empty table.
            m_distributionDataTable = ApplicationSpace.Workspace.TempEvroRixFile.CSVFileToDataTable(distFilePath);
            if (m_distributionDataTable == null)
            {
                distFilePath = findingFolderPath + GlobalDefinitions.GetKBControlFileName(GlobalDefinitions.KBFileTagEnum.DistributionDataEXCEL);
                m_distributionDataTable = ApplicationSpace.Workspace.TempEvroRixFile.ExcelFileToDataTable(distFilePath);
            }

            // The result is assigned to the field directly, bypassing the setter that would rename
            // it; the name passed in comes from the table SetDefault created at the start of this
            // method.
            m_costObjectDataTable = GlobalDefinitions.DataTableFromExcelFile(costFilePath, m_costObjectDataTable.TableName);
        }

        /// <summary>
        /// calculate the pessimistic value
        /// i.e. mean + 1 standard deviation
        /// </summary>
        /// <param name="mean"></param>
        /// <param name="stdDev"></param>
        /// <param name="max"></param>
        /// <returns></returns>
        public Double? CalculatePessimistic(Double? mean, Double? stdDev, Double? max)
        {
            // Returns null when either input is missing and otherwise the sum, with no upper
            // clamp. Example: mean 10 and deviation 3 give 13.
            if (!mean.HasValue || !stdDev.HasValue)
            {
                return null;
            }

            return mean.GetValueOrDefault() + stdDev.GetValueOrDefault();
        }

        /// <summary>
        /// calculate the optimistic value
        /// i.e. mean - 1 standard deviation, no less than 0
        /// </summary>
        /// <param name="mean"></param>
        /// <param name="stdDev"></param>
        /// <param name="min"></param>
        /// <returns></returns>
        public Double? CalculateOptimistic(Double? mean, Double? stdDev, Double? min)
        {
            // Both mean and stdDev must have values, since Nullable.Value throws
            // InvalidOperationException otherwise.
            Double optimValue = mean.Value - stdDev.Value;

            // The difference is floored at zero. Example: mean 10 and deviation 3 give 7; mean 2
            // and deviation 3 give -1, which is returned as 0.
            if (optimValue > 0)
            {
                return optimValue;
            }

            return new Double?(0);
        }

        #endregion

        #region PRIVATE FUNCTIONS

        /// <summary>
        /// parses the finding content definition (non array) from an excel range
        /// </summary>
        /// <param name="range"></param>
        private void ParseDefinition(SpreadsheetGear.IRange range)
        {
            if (range == null)
            {
                return;
            }

            // Rows are name/value pairs as written by CreateDefinitionDataTable; unknown names are
            // ignored, and any row whose value cell is empty is skipped, leaving that field as it
            // was.
            for (int row = 0; row < range.RowCount; row++)
            {
                String name = range[row, 0].Text;
                String strValue = range[row, 1].Text;
                Object objValue = range[row, 1].Value;

                if (objValue != null && objValue.ToString().Length != 0)
                {
                    if (name == "Id")
                    {
                        // In the two transactional edit states the stored Id is kept so the
                        // content keeps its identity; in every other state an import gets a fresh
                        // Guid.
                        if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEdit ||
                            ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalFullEdit)
                        {
                            Id = Guid.Parse(strValue);
                        }
                        else
                        {
                            Id = Guid.NewGuid();
                        }
                    }
                    else if (name == "Name")
                    {
                        Name = strValue;
                    }
                    else if (name == "ColumnName")
                    {
                        ColumnName = strValue;
                    }
                    else if (name == "Kind")
                    {
                        GlobalDefinitions.Kind k = GlobalDefinitions.Kind.Undefined;
                        // Parsing ignores case, and any unrecognised text sets Kind to Undefined.
                        if (Enum.TryParse(strValue, true, out k))
                        {
                            Kind = k;
                        }
                        else
                        {
                            Kind = GlobalDefinitions.Kind.Undefined;
                        }
                    }
                    else if (name == "Value")
                    {
                        // The raw cell value, not its displayed text, is converted, so numeric
                        // cells keep full precision; text cells are parsed in invariant culture.
                        Value = Convert.ToDouble(objValue, CultureInfo.InvariantCulture);
                    }
                    else if (name == "Method")
                    {
                        Method = strValue;
                    }
                    else if (name == "Type")
                    {
                        Type = strValue;
                    }
                    else if (name == "RSquare")
                    {
                        RSquare = Convert.ToDouble(objValue, CultureInfo.InvariantCulture);
                    }
                    else if (name == "StandardError")
                    {
                        StdEOrStdD = Convert.ToDouble(objValue, CultureInfo.InvariantCulture);
                    }
                    else if (name == "Optimistic")
                    {
                        Optimistic = Convert.ToDouble(objValue, CultureInfo.InvariantCulture);
                    }
                    else if (name == "Pessimistic")
                    {
                        Pessimistic = Convert.ToDouble(objValue, CultureInfo.InvariantCulture);
                    }
                }
            }
        }

        /// <summary>
        /// parses the distribution table from an excel range
        /// </summary>
        /// <param name="range"></param>
        private void ParseDistributionTable(SpreadsheetGear.IRange range)
        {
            if (range == null)
            {
                return;
            }

            // FormattedText takes each cell as its displayed text, so the rebuilt table holds the
            // strings as shown in the sheet.
            DataSet ds = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);
            if (ds == null || ds.Tables.Count == 0)
            {
                return;
            }

            // The previous table is emptied and then replaced by a copy of the first table read
            // from the range.
            m_distributionDataTable.Clear();
            m_distributionDataTable = ds.Tables[0].Copy();
        }

        /// <summary>
        /// parses the name/value pair to store the controls information from an excel range
        /// </summary> 
        /// <param name="range"></param>
        private void ParseControls(SpreadsheetGear.IRange range)
        {
            if (range == null)
            {
                return;
            }

            DataSet ds = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);
            if (ds == null || ds.Tables.Count == 0)
            {
                return;
            }

            // The dictionary is emptied first, so the range fully replaces any existing records.
            m_dataGridViewControlDict.Clear();

            DataTable nameValueTable = ds.Tables[0];
            DataGridViewControl c = null;
            DataGridViewControl.SelectedCellClass s = null;

            // Rows are read as a sequence: c is the control being built and s the cell being
            // built, both carried from row to row, and rows with an empty value are skipped.
            foreach (DataRow r in nameValueTable.Rows)
            {
                String name = r["Name"].ToString();
                Object value = r["Value"];

                if (value != null && value.ToString().Length != 0)
                {
                    // A Control.Name row commits the control built so far and starts a new one;
                    // the final control is committed after the loop. Control.Type rows are not
                    // read.
                    if (name == "Control.Name")
                    {
                        if (c != null)
                        {
                            m_dataGridViewControlDict.Add(c.Name, c);
                        }

                        c = new DataGridViewControl();
                        c.Name = value.ToString();
                    }
                    else if (name == "SelectedCell.RowIndex")
                    {
                        s = new DataGridViewControl.SelectedCellClass();
                        s.RowIndex = Convert.ToInt32(value);
                    }
                    else if (name == "SelectedCell.ColumnIndex")
                    {
                        // The ColumnIndex row completes the cell started by the preceding RowIndex
                        // row, and the cell is kept only when its IsValid check passes.
                        s.ColumnIndex = Convert.ToInt32(value);
                        
                        if (s.IsValid())
                        {
                            c.SelectedCells.SelectedCellList.Add(s);
                        }
                    }
                    else if (name == "SortedColumnIndex")
                    {
                        c.SortedColumnIndex = Convert.ToInt32(value);
                    }
                    else if (name == "SortOrder")
                    {
                        SortOrder so = SortOrder.None;
                        // Parsing is case-sensitive; text that is not a SortOrder name leaves the
                        // control's order unchanged.
                        if (Enum.TryParse<SortOrder>(value.ToString(), out so))
                        {
                            c.SortOrder = so;
                        }
                    }
                }
            }

            if (c != null)
            {
                m_dataGridViewControlDict.Add(c.Name, c);
            }
        }

        /// <summary>
        /// parses the name/value pair to store the calibration information from an excel range
        /// </summary> 
        /// <param name="range"></param>
        private void ParseCalibrations(SpreadsheetGear.IRange range)
        {
            if (range == null)
            {
                return;
            }

            DataSet ds = range.GetDataSet(SpreadsheetGear.Data.GetDataFlags.FormattedText);
            if (ds == null || ds.Tables.Count == 0)
            {
                return;
            }

            m_dataGridViewControlDict.Clear();

            DataTable nameValueTable = ds.Tables[0];
            DataGridViewControl c = null;
            DataGridViewControl.SelectedCellClass s = null;

            foreach (DataRow r in nameValueTable.Rows)
            {
                String name = r["Name"].ToString();
                Object value = r["Value"];

                if (value != null && value.ToString().Length != 0)
                {
                    if (name == "Control.Name")
                    {
                        if (c != null)
                        {
                            m_dataGridViewControlDict.Add(c.Name, c);
                        }

                        c = new DataGridViewControl();
                        c.Name = value.ToString();
                    }
                    else if (name == "SelectedCell.RowIndex")
                    {
                        s = new DataGridViewControl.SelectedCellClass();
                        s.RowIndex = Convert.ToInt32(value);
                    }
                    else if (name == "SelectedCell.ColumnIndex")
                    {
                        s.ColumnIndex = Convert.ToInt32(value);

                        if (s.IsValid())
                        {
                            c.SelectedCells.SelectedCellList.Add(s);
                        }
                    }
                    else if (name == "SortedColumnIndex")
                    {
                        c.SortedColumnIndex = Convert.ToInt32(value);
                    }
                    else if (name == "SortOrder")
                    {
                        SortOrder so = SortOrder.None;
                        if (Enum.TryParse<SortOrder>(value.ToString(), out so))
                        {
                            c.SortOrder = so;
                        }
                    }
                }
            }

            if (c != null)
            {
                m_dataGridViewControlDict.Add(c.Name, c);
            }
        }

        /// <summary>
        /// generates a 2 column DataTable from the public properties
        /// </summary>
        /// <returns></returns>
        private DataTable CreateDefinitionDataTable()
        {
            // Both columns are strings, so numbers are formatted before storage and
            // ParseDefinition converts them back.
            DataTable dataTable = new DataTable();
            dataTable.Columns.Add("Name", typeof(String));
            dataTable.Columns.Add("Value", typeof(String));
            dataTable.Rows.Add(new object[] { "Id", m_id.ToString() });
            dataTable.Rows.Add(new object[] { "Name", m_name });
            dataTable.Rows.Add(new object[] { "ColumnName", m_columnName });
            dataTable.Rows.Add(new object[] { "Kind", m_kind.ToString() });
            // The round-trip "R" format in invariant culture writes a double so that parsing it
            // back gives the same value.
            dataTable.Rows.Add(new object[] { "Value", GlobalDefinitions.ConvertNullableDoubleToString(m_value, "R", System.Globalization.CultureInfo.InvariantCulture) });
            dataTable.Rows.Add(new object[] { "Method", m_method });

            dataTable.Rows.Add(new object[] { "Type", m_type });
            dataTable.Rows.Add(new object[] { "RSquare", GlobalDefinitions.ConvertNullableDoubleToString(m_rSquare, "R", System.Globalization.CultureInfo.InvariantCulture) });
            // The StdEOrStdD value is stored under the name StandardError, the key that
            // ParseDefinition and FromXML both read.
            dataTable.Rows.Add(new object[] { "StandardError", GlobalDefinitions.ConvertNullableDoubleToString(m_stdEOrStdD, "R", System.Globalization.CultureInfo.InvariantCulture) });
            dataTable.Rows.Add(new object[] { "Optimistic", GlobalDefinitions.ConvertNullableDoubleToString(m_optimistic, "R", System.Globalization.CultureInfo.InvariantCulture) });
            dataTable.Rows.Add(new object[] { "Pessimistic", GlobalDefinitions.ConvertNullableDoubleToString(m_pessimistic, "R", System.Globalization.CultureInfo.InvariantCulture) });

            return dataTable;
        }

        /// <summary>
        /// generates the input-grids from the controls node
        /// </summary>
        /// <param name="controlsNode"></param>
        private void ReadControls(XmlNode controlsNode)
        {
            if (controlsNode == null)
            {
                return;
            }

            // Only Control children are visited, and only those whose Type attribute is
            // DataGridView are read; other types are ignored.
            foreach (XmlNode c in controlsNode.SelectNodes("./Control"))
            {
                if (c.Attributes["Type"].Value == "DataGridView")
                {
                    ReadDataGridViewControl(c);
                }
            }
        }

        /// <summary>
        /// generates the input for DataGridView
        /// </summary>
        /// <param name="controlNode"></param>
        private void ReadDataGridViewControl(XmlNode controlNode)
        {
            DataGridViewControl c = new DataGridViewControl();

            c.Name = controlNode.Attributes["Name"].Value;

            XmlNode selectedCellsNode = controlNode.SelectSingleNode("./SelectedCells");
            // A control without a SelectedCells element is dropped entirely, including its sort
            // settings.
            if (selectedCellsNode == null)
            {
                return;
            }

            String sortOrderStr = "";
            // Every SelectedCell element is added as read, with no IsValid check.
            foreach (XmlNode n in selectedCellsNode.SelectNodes("./SelectedCell"))
            {
                DataGridViewControl.SelectedCellClass s = new DataGridViewControl.SelectedCellClass();
                s.RowIndex = GlobalDefinitions.GetIntNodeValue(n, "./RowIndex");
                s.ColumnIndex = GlobalDefinitions.GetIntNodeValue(n, "./ColumnIndex");
                c.SelectedCells.SelectedCellList.Add(s);
            }

            c.SortedColumnIndex = GlobalDefinitions.GetIntNodeValue(controlNode, "./SortedColumn");
            sortOrderStr = GlobalDefinitions.GetTextNodeValue(controlNode, "./SortOrder");

            // Only the exact texts Ascending and Descending set an order; anything else leaves the
            // control's default.
            if (sortOrderStr == "Ascending") { c.SortOrder = SortOrder.Ascending; }
            else if (sortOrderStr == "Descending") { c.SortOrder = SortOrder.Descending; }

            // Dictionary.Add throws on a duplicate control name; within ControlsFromXMLString that
            // exception ends the read and is shown to the user.
            m_dataGridViewControlDict.Add(c.Name, c);
        }

        #endregion
    }
}
