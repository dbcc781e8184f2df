/*
 * Runs a batch calibration of one input column against one target metric and writes the per-row
 * results into the workspace data table as a new or refreshed column named "Input-Target". The
 * dialog fills its three lists from the workspace and the COM application, validates the entries,
 * and on Run exports the current finding to a temporary file. It then calls RunBatchCalibrations,
 * copies the returned values and statuses into the table, and registers the column's unit
 * conversion and cost object inputs. Each run's parameters and statuses are kept per calibrated
 * column, so they can be re-run, written to Excel ranges and read back. When reading back, status
 * rows are moved onto new row ids through an id map that callers fill with AddIdMapEntry before
 * the import.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.IO;
using System.Windows.Forms;
using ComponentFactory.Krypton.Toolkit;
using SpreadsheetGear;
using SpreadsheetGear.Data;
using EvroRix.Properties;

namespace EvroRix
{
    /// <summary>
    /// Modal Krypton dialog that also holds the calibration results for the open project; it
    /// outlives a single run, and ClearOnCloseProject resets it between projects.
    /// </summary>
    public class CalibrateFindingsForm : KryptonForm
    {
        private GlobalDefinitions.ApplicationControls m_currentControl = GlobalDefinitions.ApplicationControls.Undefined;
        /// <summary>
        /// True when the dialog re-runs an existing calibrated column; Initialize then loads that
        /// column's stored parameters and locks every input control.
        /// </summary>
        private bool m_rerun;
        /// <summary>
        /// When true, FromExcelWorksheet returns at once and leaves the stored calibrations as they
        /// are.
        /// </summary>
        private bool m_importingCalibrationsHandled;
        private string m_selectedColName;
        /// <summary>
        /// Parameters of the run being edited; UpdateCalibFinding overwrites them from the controls
        /// just before a run.
        /// </summary>
        private FindingCalibrationContent m_findingCalibContent;
        /// <summary>
        /// Snapshot taken by Initialize on a re-run so OK and Cancel can restore the content that
        /// was current before it.
        /// </summary>
        private FindingCalibrationContent m_prevFindingCalibContent;
        /// <summary>
        /// Stored calibration per calibrated column name, e.g. "Weight-Cost" for input "Weight" and
        /// target "Cost"; each run replaces the entry for its column with a copy.
        /// </summary>
        private Dictionary<string, FindingCalibrationContent> m_colToCalibrationContent =
            new Dictionary<string, FindingCalibrationContent>();
        /// <summary>
        /// Backing value for the DialogResult property below; SetDefaultValues resets it to None.
        /// </summary>
        private DialogResult m_dr;
        private GlobalDefinitions.FindingActionEnum m_findingActionEnum;
        private string m_prevCOName;
        /// <summary>
        /// Cost object definition names, filled from the COM application only once and then reused
        /// on later openings.
        /// </summary>
        private List<string> m_costObjectList;
        /// <summary>
        /// List entry that stands for the grid's "Definition Name" column rather than a real
        /// definition; when it is selected the run passes an empty cost object name.
        /// </summary>
        private string m_useCODefColumn = "<Use Definition Name Column>";
        private Dictionary<string, bool> m_coNames = new Dictionary<string, bool>();
        /// <summary>
        /// Maps a new row id to the old row id it came from; StatusFromExcelWorksheet uses it to
        /// move imported statuses onto the current rows.
        /// </summary>
        private Dictionary<string, string> m_rowIdMap = new Dictionary<string, string>();
        /// <summary>
        /// Optional calibration period as text, parsed with DateTime.Parse at run time; empty means
        /// the default period.
        /// </summary>
        private string startDate;
        private string endDate;
        private IContainer components;
        private KryptonLabel kryptonLabelInputName;
        private KryptonComboBox kryptonComboBoxInputName;
        private KryptonLabel kryptonLabelCostObjectName;
        private KryptonComboBox kryptonComboBoxCostObjectName;
        private KryptonLabel kryptonLabelTargetName;
        private KryptonComboBox kryptonComboBoxTargetName;
        private KryptonLabel kryptonLabelTolerance;
        private TextBox textBoxTolerance;
        private KryptonLabel kryptonLabelIterations;
        private TextBox textBoxIterations;
        private KryptonButton kryptonButtonOK;
        private KryptonButton kryptonButtonCancel;
        public delegate void CalibrateFindingsFormButtonClickedEventHandler(object sender, EventArgs e);
        public event CalibrateFindingsFormButtonClickedEventHandler OnCalibrateFindingsFormButtonClicked;

        /// <summary>
        /// The controls must exist before anything touches them, so InitializeComponent runs first;
        /// SetDefaultValues only resets fields.
        /// </summary>
        public CalibrateFindingsForm()
        {
            InitializeComponent();
            SetDefaultValues();
        }

        /// <summary>
        /// The setter reads CostObjectName from the new value, so assigning null throws a
        /// NullReferenceException.
        /// </summary>
        public FindingCalibrationContent FindingCalibrationContent
        {
            get
            {
                return m_findingCalibContent;
            }
            set
            {
                m_findingCalibContent = value;
                m_prevCOName = m_findingCalibContent.CostObjectName;
            }
        }
        public bool GetCostObjectListEnabled()
        {
            return kryptonComboBoxCostObjectName.Enabled;
        }
        public bool GetInputNameListEnabled()
        {
            return kryptonComboBoxInputName.Enabled;
        }
        public bool GetTargetNameListEnabled()
        {
            return kryptonComboBoxTargetName.Enabled;
        }
        public bool GetToleranceTextBoxEnabled()
        {
            return textBoxTolerance.Enabled;
        }
        public bool GetIterationsTextBoxEnabled()
        {
            return textBoxIterations.Enabled;
        }
        public bool GetOKButtonEnabled()
        {
            return kryptonButtonOK.Enabled;
        }
        /// <summary>
        /// These three getters return an empty string when nothing is selected in the list.
        /// </summary>
        public string GetSelectedCostObjectName()
        {
            if (kryptonComboBoxCostObjectName.SelectedItem == null)
            {
                return "";
            }
            return kryptonComboBoxCostObjectName.SelectedItem.ToString();
        }
        public string GetSelectedInputName()
        {
            if (kryptonComboBoxInputName.SelectedItem == null)
            {
                return "";
            }
            return kryptonComboBoxInputName.SelectedItem.ToString();
        }
        public string GetSelectedTargetName()
        {
            if (kryptonComboBoxTargetName.SelectedItem == null)
            {
                return "";
            }
            return kryptonComboBoxTargetName.SelectedItem.ToString();
        }
        public string GetToleranceValueText()
        {
            return textBoxTolerance.Text;
        }
        public string GetIterationValueText()
        {
            return textBoxIterations.Text;
        }
        public KryptonComboBox GetCostObjectComboBox()
        {
            return this.kryptonComboBoxCostObjectName;
        }
        public KryptonComboBox GetInputComboBox()
        {
            return this.kryptonComboBoxInputName;
        }
        public KryptonComboBox GetTargetComboBox()
        {
            return this.kryptonComboBoxTargetName;
        }
        /// <summary>
        /// Only the form's own Run and Cancel handlers set this; only an OK result raises
        /// OnCalibrateFindingsFormButtonClicked, so Cancel notifies no one.
        /// </summary>
        public DialogResult DialogResult
        {
            get
            {
                return m_dr;
            }
            private set
            {
                m_dr = value;
                if ((OnCalibrateFindingsFormButtonClicked != null)
                    && (m_dr == DialogResult.OK))
                {
                    OnCalibrateFindingsFormButtonClicked(this, EventArgs.Empty);
                }
            }
        }

        public GlobalDefinitions.FindingActionEnum FindingActionEnum
        {
            get { return m_findingActionEnum; }
            set { m_findingActionEnum = value; }
        }

        public GlobalDefinitions.ApplicationControls CurrentControl
        {
            get
            {
                return m_currentControl;
            }
            set
            {
                m_currentControl = value;
            }
        }

        public bool ReRun
        {
            get
            {
                return m_rerun;
            }
            set
            {
                m_rerun = value;
            }
        }

        public bool ImportingCalibrationsHandled
        {
            get
            {
                return m_importingCalibrationsHandled;
            }
            set
            {
                m_importingCalibrationsHandled = value;
            }
        }

        public string SelectedColName
        {
            get
            {
                return m_selectedColName;
            }
            set
            {
                m_selectedColName = value;
            }
        }

        /// <summary>
        /// Keys are calibrated column names such as "Input-Target".
        /// </summary>
        public bool ColumnContainsCalibrationData(string colName)
        {
            return m_colToCalibrationContent.ContainsKey(colName);
        }

        /// <summary>
        /// Returns the stored instance itself, not a copy, so callers that change it change the
        /// stored calibration; null when the column has none.
        /// </summary>
        public FindingCalibrationContent CalibrationContent(string colName)
        {
            if ((m_colToCalibrationContent.Count > 0) && m_colToCalibrationContent.ContainsKey(colName))
            {
                return m_colToCalibrationContent[colName];
            }
            return null;
        }

        public bool CalibrationExists()
        {
            return (m_colToCalibrationContent.Count > 0);
        }

        #region private functions

        /// <summary>
        /// Calibration needs the workspace database table, because results are written into it;
        /// ValidateFormData blocks Run without it.
        /// </summary>
        private bool DataSourceAvailable()
        {
            return (ApplicationSpace.Workspace.EvroRixDBDataTable != null);
        }
        #endregion private functions

        /// <summary>
        /// Prepares the controls and the OK state, then shows the modal dialog only when EvroRix
        /// owns the application, the ribbon's Calibrate Findings button was clicked and the project
        /// is in Search mode. Otherwise nothing is shown and DialogResult keeps its previous value.
        /// Either way the workspace's cost object definition names are replaced with the contents
        /// of m_coNames.
        /// </summary>
        public void ShowDialog()
        {
            Initialize();
            kryptonButtonOK.Enabled = ValidateFormData();
            if ((ApplicationSpace.Owner == GlobalDefinitions.ApplicationOwner.EvroRix)
                && ApplicationSpace.Workspace.RibbonBarHomeTabCalibrationGroupOptions.CalibrateFindingsButtonClicked
                && (ApplicationSpace.Workspace.Project.ProjectActionEnum == GlobalDefinitions.ProjectActionEnum.Search))
            {
                DialogResult = base.ShowDialog();
            }
            ApplicationSpace.Workspace.CostObjectDefinitionNames.Clear();
            foreach (KeyValuePair<string, bool> dict in m_coNames)
            {
                ApplicationSpace.Workspace.CostObjectDefinitionNames.Add(dict.Key, dict.Value);
            }
        }

        /// <summary>
        /// Resets per-dialog state but keeps m_colToCalibrationContent, so calibrations already run
        /// survive a reset.
        /// </summary>
        public void SetDefaultValues()
        {
            m_dr = DialogResult.None;
            m_findingActionEnum = GlobalDefinitions.FindingActionEnum.Create;
            m_currentControl = GlobalDefinitions.ApplicationControls.Undefined;
            m_findingCalibContent = new FindingCalibrationContent();
            m_prevFindingCalibContent = new FindingCalibrationContent();
            m_rerun = false;
            m_importingCalibrationsHandled = false;
            m_selectedColName = "";
            m_prevCOName = "";
            m_costObjectList = new List<string>();
            m_rowIdMap.Clear();
            this.startDate = "";
            this.endDate = "";
        }

        public KryptonButton GetOKButton() {
            return kryptonButtonOK;
        }

        /// <summary>
        /// On a re-run, saves the current content and then loads a copy of the stored calibration
        /// for m_selectedColName; the Fill methods read m_findingCalibContent, so this order
        /// matters. Tolerance falls back to 0.5 and iterations to 30 when the content has no value.
        /// </summary>
        private void Initialize()
        {
            if (m_rerun)
            {
                m_prevFindingCalibContent = m_findingCalibContent.Copy();
                if (m_colToCalibrationContent.ContainsKey(m_selectedColName))
                {
                    m_findingCalibContent = m_colToCalibrationContent[m_selectedColName].Copy();
                }
                kryptonButtonOK.Text = "Rerun";
            }
            else
            {
                kryptonButtonOK.Text = "Run";
            }
            FillCostObjectNamesComboBoxControl();
            FillInputNamesComboBoxControl();
            FillMetricsComboBoxControl();
            if ((m_findingCalibContent == null) || (!m_findingCalibContent.Tolerance.HasValue))
            {
                textBoxTolerance.Text = "0.5";
            }
            else
            {
                textBoxTolerance.Text = m_findingCalibContent.Tolerance.ToString();
            }
            if ((m_findingCalibContent == null) || (!m_findingCalibContent.Iterations.HasValue))
            {
                textBoxIterations.Text = "30";
            }
            else
            {
                textBoxIterations.Text = m_findingCalibContent.Iterations.ToString();
            }
            // A re-run repeats the stored parameters exactly, so none of the inputs can be edited.
            kryptonComboBoxCostObjectName.Enabled = kryptonComboBoxInputName.Enabled = kryptonComboBoxTargetName.Enabled = !m_rerun;
            textBoxTolerance.Enabled = !m_rerun;
            textBoxIterations.Enabled = !m_rerun;
        }

        /// <summary>
        /// Builds a placeholder input finding when the workspace has no current finding, so
        /// RunBatchCalibrations still gets a findings file. It holds copies of the workspace
        /// distribution, cost object, filter and grid tables; the "Level" column is dropped from
        /// the grid copy.
        /// </summary>
        public void CreateDummyFinding(ref Finding newFinding)
        {
            FindingContent newFindingContent = new FindingContent(System.Guid.NewGuid());
            newFindingContent.Name = "temp finding";
            newFindingContent.ColumnName = "temp";
            newFindingContent.Value = 0.0;
            newFindingContent.Method = GlobalDefinitions.FindingMethodDict["Data"];
            newFindingContent.Type = "Data Point";
            newFindingContent.RSquare = null;
            newFindingContent.StdEOrStdD = null;
            newFindingContent.DistributionDataTable = ApplicationSpace.Workspace.DistributionDataTable == null ?
                null : ApplicationSpace.Workspace.DistributionDataTable.Copy();
            newFindingContent.CostObjectDataTable = ApplicationSpace.Workspace.CostObjectDataTable == null ? null : 
                ApplicationSpace.Workspace.CostObjectDataTable.Copy();

            newFinding.Id = newFindingContent.FindingId;
            newFinding.Type = GlobalDefinitions.FindingType.InputFinding;
            newFinding.FindingContents.Add(newFindingContent.Name, newFindingContent.Copy());
            newFinding.Name = newFindingContent.Name;
            newFinding.FilterConditions = ApplicationSpace.Workspace.TreeViewFilterConditions.Copy();
            newFinding.DataGridDataTable = ApplicationSpace.Workspace.DataGridDataTable.Copy();
            if (newFinding.DataGridDataTable.Columns.Contains("Level"))
            {
                newFinding.DataGridDataTable.Columns.Remove("Level");
            }
        }

        /// <summary>
        /// Turns a displayed column name into the name passed to the calibration API by stripping
        /// newline, carriage return and tab characters and the "_input" or "_metric" suffix.
        /// Replace removes every occurrence once the name ends with the suffix, e.g. "Mass\n_input"
        /// gives "Mass".
        /// </summary>
        private string RemoveSpecialChars(string inString)
        {
            inString = inString.Replace("\n", string.Empty);
            inString = inString.Replace("\r", string.Empty);
            inString = inString.Replace("\t", string.Empty);
            if (inString.EndsWith("_input"))
            {
                inString = inString.Replace("_input", string.Empty);
            }
            if (inString.EndsWith("_metric"))
            {
                inString = inString.Replace("_metric", string.Empty);
            }
            return inString;
        }

        /// <summary>
        /// Performs the calibration. The button is public, so a disabled-state call is refused with
        /// an exception. Order: save the control values, export the finding to a temporary .tpfnd
        /// file, run the API, write values into the calibrated column, store the content, delete
        /// the temporary files, raise the OK event, register a new column's unit conversion and
        /// inputs, move the column beside its input, then refresh search, the finding and the grid
        /// selection.
        /// </summary>
        public void kryptonButtonOK_Click(object sender, EventArgs e)
        {
            if (!this.kryptonButtonOK.Enabled)
            {
                throw new Exception("OK button is disabled!");
            }
            if (m_findingCalibContent != null)
            {
                UpdateCalibFinding();
                ApplicationSpace.Workspace.TempEvroRixFile.CreateKBFolder();
                Finding newFinding;
                string filePath = ApplicationSpace.Workspace.TempEvroRixFile.KBFolderPath + "calibrateFindings.tpfnd";
                Findings calFindingList = new Findings();
                bool doUpdates = false;
                // With no current finding a placeholder is exported; with one, the existing
                // project finding is exported and later updated through EditFinding.
                if (ApplicationSpace.Workspace.FindingContent == null)
                {
                    newFinding = new Finding();
                    CreateDummyFinding(ref newFinding);
                    calFindingList.Add(newFinding);
                }
                else
                {
                    newFinding = ApplicationSpace.Workspace.ProjectFindings.GetFinding(
                        ApplicationSpace.Workspace.FindingContent.FindingId);
                    calFindingList.Add(newFinding);
                    doUpdates = true;
                }
                // An export failure is only shown to the user; the run still goes on with whatever
                // file exists at filePath.
                try
                {
                    ApplicationSpace.Workspace.ExportFindings(calFindingList, filePath, true);
                }
                catch (Exception ex)
                {
                    ApplicationSpace.EvroRixMessageBox.Show(ex.Message);
                }
                Cursor.Current = Cursors.WaitCursor;
                // int.Parse throws on text that is not an integer; the key filter only blocks
                // typed characters, not pasted text.
                int iterations = int.Parse(textBoxIterations.Text);
                // Default period is one year from now, e.g. no dates set and today 1 March gives 1
                // March to 1 March next year; a start date alone gives a period of one year from
                // that date.
                DateTime calibStart = DateTime.Now;
                if (startDate != "")
                {
                    calibStart = DateTime.Parse(startDate);
                }
                DateTime calibEnd = calibStart.AddYears(1);
                if (endDate != "")
                {
                    calibEnd = DateTime.Parse(endDate);
                }
                string calibCOName = m_findingCalibContent.CostObjectName;
                if (m_findingCalibContent.CostObjectName == m_useCODefColumn)
                {
                    calibCOName = "";
                }
                TruePlanningApi_16_2.DataSet dataAPI = ApplicationSpace.ComApp.RunBatchCalibrations(
                    filePath, RemoveSpecialChars(m_findingCalibContent.InputName),
                    RemoveSpecialChars(m_findingCalibContent.TargetName), calibCOName,
                    (double)m_findingCalibContent.Tolerance, iterations, calibStart, calibEnd);
                // The calibrated column takes a copy of the input column's unit conversion, marked
                // as a calibrated input with its input and target names.
                UnitConversion uc = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(m_findingCalibContent.InputName);
                UnitConversion ucCalib = new UnitConversion();
                ucCalib = uc.Copy();
                string calibName = m_findingCalibContent.InputName + "-" + m_findingCalibContent.TargetName;
                ucCalib.CalibColumnInfo.Calibrated = true;
                ucCalib.CalibColumnInfo.InputName = m_findingCalibContent.InputName;
                ucCalib.CalibColumnInfo.OutputName = m_findingCalibContent.TargetName;
                ucCalib.Kind = GlobalDefinitions.Kind.CalibratedInput;
                // A name that already exists means an earlier run of the same input and target;
                // that column is reused and its existing dictionary entries get the new
                // conversion.
                int dataTableIndex = ApplicationSpace.Workspace.EvroRixDBDataTable.Columns.IndexOf(calibName);
                DataColumn calibColumn = new DataColumn();
                if (dataTableIndex != -1)
                {
                    calibColumn = ApplicationSpace.Workspace.EvroRixDBDataTable.Columns[dataTableIndex];
                    if (ApplicationSpace.Workspace.Project.MangledColumnNameUNCDict.ContainsKey(calibName.ToLower()))
                    {
                        ApplicationSpace.Workspace.Project.MangledColumnNameUNCDict[calibName.ToLower()] = ucCalib.Copy();
                    }
                    if (ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict.ContainsKey(calibName.ToLower()))
                    {
                        ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict[calibName.ToLower()] = ucCalib.Copy();
                    }
                }
                else
                {
                    // A new column is nullable double, so rows that get no value from the API stay
                    // DBNull.
                    calibColumn = ApplicationSpace.Workspace.EvroRixDBDataTable.Columns.Add(
                        calibName, typeof(double));
                    calibColumn.AllowDBNull = true;
                }
                // The API grid is read as a two-dimensional array whose third column (index 2)
                // holds the values. Length / 3 gives the row count, and each cost object takes
                // five rows: id, title, value, status code, description. E.g. Length 30 gives 10
                // rows, read as groups starting at rows 0 and 5.
                Array dataGrid = dataAPI.GetGrid(0);
                int rowCount = dataGrid.Length / 3;
                m_findingCalibContent.DataCalibrationStatus.Clear();
                m_findingCalibContent.DataCalibrationStatusDesc.Clear();
                Dictionary<string, double> calibData = new Dictionary<string, double>();
                for (int dataGridRow = 0; dataGridRow < rowCount; dataGridRow += 5) {
                    object costObjId = dataGrid.GetValue(dataGridRow, 2);
                    object title1 = dataGrid.GetValue(dataGridRow + 1, 2);
                    object calibValue = dataGrid.GetValue(dataGridRow + 2, 2);
                    object calibStatusCode = dataGrid.GetValue(dataGridRow + 3, 2);
                    object calibStatusDesc = dataGrid.GetValue(dataGridRow + 4, 2);
                    // Rows are looked up by Id in the database table first, then in the finding's
                    // own grid table; ids found in neither are skipped without a status.
                    DataRow[] rowsToSet = ApplicationSpace.Workspace.EvroRixDBDataTable.Select(
                        "Id='" + costObjId.ToString() + "'");
                    if (rowsToSet.Length == 0)
                    {
                        FindingContent fc = (FindingContent)newFinding.FindingContents[0];
                        rowsToSet = newFinding.DataGridDataTable.Select(
                            "Id='" + costObjId.ToString() + "'");
                    }
                    if (rowsToSet.Length == 0)
                    {
                        continue;
                    }
                    // The value is unboxed as double, so anything but a boxed double throws
                    // InvalidCastException. calibData.Add throws if the API returns the same id
                    // twice.
                    rowsToSet[0][calibColumn.Ordinal] = (double)calibValue;
                    calibData.Add(costObjId.ToString(), (double)calibValue);
                    m_findingCalibContent.DataCalibrationStatus.Add(costObjId.ToString(),
                        (GlobalDefinitions.CalibrationStatus)Convert.ToInt32(calibStatusCode));
                    m_findingCalibContent.DataCalibrationStatusDesc.Add(costObjId.ToString(),
                        calibStatusDesc.ToString());
                }
                // The content is stored after the statuses are filled in, so the copy carries this
                // run's statuses.
                if (m_colToCalibrationContent.ContainsKey(calibName))
                {
                    m_colToCalibrationContent[calibName] = m_findingCalibContent.Copy();
                }
                else
                {
                    m_colToCalibrationContent.Add(calibName, m_findingCalibContent.Copy());
                }
                System.IO.File.Delete(filePath);
                ApplicationSpace.Workspace.TempEvroRixFile.DeleteTempFolder();
                Cursor.Current = Cursors.Default;
                // Raises OnCalibrateFindingsFormButtonClicked here, before cost object inputs are
                // added and the column is moved, so handlers see the table before those steps.
                DialogResult = DialogResult.OK;
                #region add calib column/unit conversion
                // Only a brand-new column is registered. Its long-name entry is added with a null
                // conversion, and each cost object named by a returned id gets a calibrated input
                // holding its value. Guid.Parse throws if an id is not a GUID, and ids with no
                // cost object are skipped.
                if (dataTableIndex == -1)
                {
                    ApplicationSpace.Workspace.Project.MangledColumnNameUNCDict.Add(calibName.ToLower(), ucCalib);
                    ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict.Add(calibName.ToLower(), null);
                    foreach (KeyValuePair<string, double> dict in calibData)
                    {
                        CostObjectInput newCostObjectInput = new CostObjectInput();
                        newCostObjectInput.Name = calibName;
                        newCostObjectInput.ShortName = calibName;
                        newCostObjectInput.DataType = ucCalib.ValueTypeShortName;
                        newCostObjectInput.UserValue.Total = dict.Value.ToString();
                        newCostObjectInput.Country = ucCalib.CountryId;
                        newCostObjectInput.EconomicBaseYear = ucCalib.EconomicBaseYear;
                        newCostObjectInput.Units = ucCalib.Unit;
                        newCostObjectInput.Calibrated = true;
                        System.Guid costObjId = System.Guid.Parse(dict.Key);
                        CostObject costObj = (CostObject)ApplicationSpace.Workspace.Project.CostObjects[costObjId];
                        if (costObj != null)
                        {
                            costObj.Inputs.Add(newCostObjectInput.ShortName, newCostObjectInput);
                        }
                    }
                }
                #endregion add calib column/unit conversion
                // Places the calibrated column right after its input; if the input column is
                // missing, IndexOf gives -1 and the column moves to position 0.
                int inputIndex = ApplicationSpace.Workspace.EvroRixDBDataTable.Columns.IndexOf(
                    m_findingCalibContent.InputName);
                ApplicationSpace.Workspace.EvroRixDBDataTable.Columns[calibName].SetOrdinal(inputIndex + 1);
                // Reassigning the table to itself only re-invokes the EvroRixDBDataTable
                // setter after the column change.
                ApplicationSpace.Workspace.EvroRixDBDataTable = ApplicationSpace.Workspace.EvroRixDBDataTable;
                ApplicationSpace.SearchUserControl.DoSearch();
                if (doUpdates)
                {
                    ApplicationSpace.Workspace.EditFinding(newFinding, (FindingContent)newFinding.FindingContents[0]);
                    ApplicationSpace.Workspace.PushFindingToControls();
                }
                ApplicationSpace.MainDataGridUserControl.SelectNewCalibratedColumn(calibName);
            }
            // Clearing the selected column and restoring the pre-re-run content leaves the form
            // ready for the next ordinary Run.
            m_selectedColName = "";
            if (m_rerun)
            {
                m_findingCalibContent = m_prevFindingCalibContent.Copy();
            }
            this.Close();
        }

        /// <summary>
        /// Only resets selection and re-run state; no event is raised because the result is Cancel.
        /// </summary>
        public void kryptonButtonCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            m_selectedColName = "";
            if (m_rerun)
            {
                m_findingCalibContent = m_prevFindingCalibContent.Copy();
            }
            this.Close();
        }

        private void UpdateCalibFinding()
        {
            if (kryptonComboBoxCostObjectName.SelectedItem == null)
            {
                m_findingCalibContent.CostObjectName = "Hardware Component";
            }
            else
            {
                m_findingCalibContent.CostObjectName = kryptonComboBoxCostObjectName.SelectedItem.ToString();
            }
            if (kryptonComboBoxInputName.SelectedItem == null)
            {
                m_findingCalibContent.InputName = "Weight of Structure";
            }
            else
            {
                m_findingCalibContent.InputName = kryptonComboBoxInputName.SelectedItem.ToString();
            }
            if (kryptonComboBoxTargetName.SelectedItem == null)
            {
                m_findingCalibContent.TargetName = "Estimated Cost";
            }
            else
            {
                m_findingCalibContent.TargetName = kryptonComboBoxTargetName.SelectedItem.ToString();
            }
            m_findingCalibContent.Tolerance = Convert.ToDouble(textBoxTolerance.Text);
            m_findingCalibContent.Iterations = int.Parse(textBoxIterations.Text);
        }

        /// <summary>
        /// Run is allowed only when all three lists have a selection, both text boxes hold
        /// non-blank text and the database table exists; the numbers themselves are not checked
        /// here.
        /// </summary>
        private bool ValidateFormData()
        {
            if (kryptonComboBoxCostObjectName.SelectedItem == null) { return false; }
            if (kryptonComboBoxInputName.SelectedItem == null) { return false; }
            if (kryptonComboBoxTargetName.SelectedItem == null) { return false; }
            if (string.IsNullOrEmpty(textBoxTolerance.Text) || string.IsNullOrWhiteSpace(textBoxTolerance.Text)) { return false; }
            if (string.IsNullOrEmpty(textBoxIterations.Text) || string.IsNullOrWhiteSpace(textBoxIterations.Text)) { return false; }
            if (!DataSourceAvailable()) { return false; }
            return true;
        }

        /// <summary>
        /// These handlers re-evaluate the OK button after each change.
        /// </summary>
        private void textBoxInputName_TextChanged(object sender, EventArgs e)
        {
            this.kryptonButtonOK.Enabled = ValidateFormData();
        }

        private void textBoxCostObjectName_TextChanged(object sender, EventArgs e)
        {
            this.kryptonButtonOK.Enabled = ValidateFormData();
        }

        private void textBoxTargetName_TextChanged(object sender, EventArgs e)
        {
            this.kryptonButtonOK.Enabled = ValidateFormData();
        }

        private void textBoxTolerance_TextChanged(object sender, EventArgs e)
        {
            this.kryptonButtonOK.Enabled = ValidateFormData();
        }

        private void textBoxIterations_TextChanged(object sender, EventArgs e)
        {
            this.kryptonButtonOK.Enabled = ValidateFormData();
        }

        /// <summary>
        /// On a re-run with a cached list, shows only the stored cost object, adding it when the
        /// list is empty. Otherwise it builds the definition list once from the COM application,
        /// skipping parents and duplicates. The "Definition Name" entry is added only while the
        /// grid has that column and then becomes the default choice when no name is stored. The
        /// list is reloaded sorted and the stored name selected.
        /// </summary>
        private void FillCostObjectNamesComboBoxControl()
        {
            if (m_rerun && (m_costObjectList.Count > 0))
            {
                if (kryptonComboBoxCostObjectName.Items.Count == 0)
                {
                    kryptonComboBoxCostObjectName.Items.Add(m_findingCalibContent.CostObjectName);
                }
                kryptonComboBoxCostObjectName.SelectedItem = m_findingCalibContent.CostObjectName;
            }
            else
            {
                bool definitionPresent = ApplicationSpace.Workspace.DataGridDataTable.Columns.Contains(
                    "Definition Name");
                if (m_costObjectList.Count == 0)
                {
                    // obtain cost objects list only one time as it won't change in calibration process
                    foreach (TruePlanningApi_16_2.CostObjectDefinition costObjectDefinition in ApplicationSpace.ComApp.CostObjectDefinitions)
                    {
                        if ((costObjectDefinition.IsParent) || (m_costObjectList.Contains(costObjectDefinition.Name)))
                        {
                            continue;
                        }
                        m_costObjectList.Add(costObjectDefinition.Name);
                    }
                }
                if (definitionPresent && !m_costObjectList.Contains(m_useCODefColumn))
                {
                    m_costObjectList.Add(m_useCODefColumn);
                }
                if (!definitionPresent && m_costObjectList.Contains(m_useCODefColumn)) {
                    m_costObjectList.Remove(m_useCODefColumn);
                }
                kryptonComboBoxCostObjectName.Items.Clear();
                kryptonComboBoxCostObjectName.Sorted = true;
                foreach (string strCostObjectName in m_costObjectList)
                {
                    kryptonComboBoxCostObjectName.Items.Add(strCostObjectName);
                }
                if (!definitionPresent)
                {
                    kryptonComboBoxCostObjectName.Items.Remove(m_useCODefColumn);
                } else if (m_findingCalibContent.CostObjectName == "")
                {
                    m_findingCalibContent.CostObjectName = m_useCODefColumn;
                }
                if (m_findingCalibContent.CostObjectName != "")
                {
                    kryptonComboBoxCostObjectName.SelectedItem = m_findingCalibContent.CostObjectName;
                }
            }
        }

        /// <summary>
        /// Selections that clear the list return early and leave the OK state unchanged.
        /// </summary>
        private void kryptonComboBoxCostObjectName_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (kryptonComboBoxCostObjectName.SelectedItem == null)
            {
                return;
            }
            var selectedCostObjectName = kryptonComboBoxCostObjectName.SelectedItem.ToString();
            m_prevCOName = selectedCostObjectName;
            this.kryptonButtonOK.Enabled = ValidateFormData();
        }

        private void kryptonComboBoxInputName_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (kryptonComboBoxInputName.SelectedItem == null)
            {
                return;
            }
            this.kryptonButtonOK.Enabled = ValidateFormData();
        }

        /// <summary>
        /// On a re-run the list is reduced to the stored input name when it holds no items or a
        /// single different one, then that name is selected. Otherwise items come from the main
        /// grid and are reloaded only when the count differs from the current list, so a same-sized
        /// list with other names is kept. The stored name, or nothing, is then selected.
        /// </summary>
        private void FillInputNamesComboBoxControl()
        {
            if (m_rerun)
            {
                if (kryptonComboBoxInputName.Items.Count == 0)
                {
                    kryptonComboBoxInputName.Items.Add(m_findingCalibContent.InputName);
                }
                else if (kryptonComboBoxInputName.Items.Count == 1 &&
                    kryptonComboBoxInputName.Items[0].ToString() != m_findingCalibContent.InputName)
                {
                    kryptonComboBoxInputName.Items.Clear();
                    kryptonComboBoxInputName.Items.Add(m_findingCalibContent.InputName);
                }
            }
            if (m_rerun && (kryptonComboBoxInputName.Items.Count > 0))
            {
                kryptonComboBoxInputName.SelectedItem = m_findingCalibContent.InputName;
            }
            else
            {
                List<string> inputList = ApplicationSpace.MainDataGridUserControl.GetInputListForCalibration();
                if (kryptonComboBoxInputName.Items.Count == 0 ||
                    (kryptonComboBoxInputName.Items.Count != inputList.Count))
                {
                    kryptonComboBoxInputName.Items.Clear();
                    foreach (string input in inputList)
                    {
                        kryptonComboBoxInputName.Items.Add(input);
                    }
                    kryptonComboBoxInputName.Sorted = true;
                }
                if (m_findingCalibContent.InputName != null && m_findingCalibContent.InputName != "")
                {
                    kryptonComboBoxInputName.SelectedItem = m_findingCalibContent.InputName;
                }
                else
                {
                    kryptonComboBoxInputName.SelectedItem = null;
                }
            }
        }

        private void kryptonComboBoxTargetName_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (kryptonComboBoxTargetName.SelectedItem == null)
            {
                return;
            }
            this.kryptonButtonOK.Enabled = ValidateFormData();
        }

        /// <summary>
        /// Unlike the input list, the stored target is added to an empty list only on a re-run
        /// without a data source. The single-item replacement applies whether or not this is a
        /// re-run. The rest mirrors FillInputNamesComboBoxControl, using the grid's metrics list.
        /// </summary>
        private void FillMetricsComboBoxControl()
        {
            if (m_rerun && !DataSourceAvailable() && (kryptonComboBoxTargetName.Items.Count == 0))
            {
                kryptonComboBoxTargetName.Items.Add(m_findingCalibContent.TargetName);
            }
            else if (kryptonComboBoxTargetName.Items.Count == 1 &&
                kryptonComboBoxTargetName.Items[0].ToString() != m_findingCalibContent.TargetName)
            {
                kryptonComboBoxTargetName.Items.Clear();
                kryptonComboBoxTargetName.Items.Add(m_findingCalibContent.TargetName);
            }
            if (m_rerun && (kryptonComboBoxTargetName.Items.Count > 0))
            {
                kryptonComboBoxTargetName.SelectedItem = m_findingCalibContent.TargetName;
            }
            else
            {
                List<string> calibrateList = ApplicationSpace.MainDataGridUserControl.GetMetricsListForCalibration();
                if (kryptonComboBoxTargetName.Items.Count == 0 ||
                    (kryptonComboBoxTargetName.Items.Count != calibrateList.Count))
                {
                    kryptonComboBoxTargetName.Items.Clear();
                    foreach (string input in calibrateList)
                    {
                        kryptonComboBoxTargetName.Items.Add(input);
                    }
                    kryptonComboBoxTargetName.Sorted = true;
                }
                if (m_findingCalibContent.TargetName != null && m_findingCalibContent.TargetName != "")
                {
                    kryptonComboBoxTargetName.SelectedItem = m_findingCalibContent.TargetName;
                }
                else
                {
                    kryptonComboBoxTargetName.SelectedItem = null;
                }
            }
        }

        private void textBoxIterations_KeyPress(object sender, KeyPressEventArgs e)
        {
            // Lets through control keys and digits only. Only typed keys are filtered;
            // the value is still parsed as an integer on Run.
            if (!char.IsControl(e.KeyChar) && !char.IsDigit(e.KeyChar))
            {
                e.Handled = true;
            }
            if (e.KeyChar == '.'
                && (sender as TextBox).Text.IndexOf('.') > -1)
            {
                e.Handled = true;
            }
        }

        /// <summary>
        /// Emptying both lists makes the next Fill calls reload them from the grid.
        /// </summary>
        private void ClearInputsMetrics()
        {
            kryptonComboBoxInputName.Items.Clear();
            kryptonComboBoxTargetName.Items.Clear();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Lays out the dialog and wires handlers: SelectedIndexChanged on the three lists,
        /// TextChanged on tolerance and iterations, KeyPress on iterations, and Click on Run and
        /// Cancel.
        /// </summary>
        private void InitializeComponent()
        {
            ComponentResourceManager resources = new ComponentResourceManager(typeof(CalibrateFindingsForm));
            this.kryptonComboBoxInputName = new KryptonComboBox();
            this.kryptonComboBoxTargetName = new KryptonComboBox();
            this.kryptonLabelInputName = new KryptonLabel();
            this.kryptonLabelTargetName = new KryptonLabel();
            this.kryptonLabelTolerance = new KryptonLabel();
            this.textBoxTolerance = new TextBox();
            this.kryptonLabelCostObjectName = new KryptonLabel();
            this.kryptonComboBoxCostObjectName = new KryptonComboBox();
            this.kryptonButtonOK = new KryptonButton();
            this.kryptonButtonCancel = new KryptonButton();
            this.kryptonLabelIterations = new KryptonLabel();
            this.textBoxIterations = new TextBox();
            ((ISupportInitialize)(this.kryptonComboBoxInputName)).BeginInit();
            ((ISupportInitialize)(this.kryptonComboBoxTargetName)).BeginInit();
            ((ISupportInitialize)(this.kryptonComboBoxCostObjectName)).BeginInit();
            this.SuspendLayout();
            // kryptonComboBoxInputName
            this.kryptonComboBoxInputName.DropDownStyle = ComboBoxStyle.DropDownList;
            this.kryptonComboBoxInputName.DropDownWidth = 155;
            this.kryptonComboBoxInputName.Location = new System.Drawing.Point(8, 82);
            this.kryptonComboBoxInputName.Margin = new Padding(0);
            this.kryptonComboBoxInputName.Name = "kryptonComboBoxInputName";
            this.kryptonComboBoxInputName.Size = new System.Drawing.Size(297, 21);
            this.kryptonComboBoxInputName.TabIndex = 3;
            this.kryptonComboBoxInputName.SelectedIndexChanged += new System.EventHandler(this.kryptonComboBoxInputName_SelectedIndexChanged);
            // 
            // kryptonComboBoxTargetName
            // 
            this.kryptonComboBoxTargetName.DropDownStyle = ComboBoxStyle.DropDownList;
            this.kryptonComboBoxTargetName.DropDownWidth = 155;
            this.kryptonComboBoxTargetName.Location = new System.Drawing.Point(8, 133);
            this.kryptonComboBoxTargetName.Margin = new Padding(0);
            this.kryptonComboBoxTargetName.Name = "kryptonComboBoxTargetName";
            this.kryptonComboBoxTargetName.Size = new System.Drawing.Size(297, 21);
            this.kryptonComboBoxTargetName.TabIndex = 5;
            this.kryptonComboBoxTargetName.SelectedIndexChanged += new System.EventHandler(this.kryptonComboBoxTargetName_SelectedIndexChanged);
            // 
            // kryptonLabelInputName
            // 
            this.kryptonLabelInputName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelInputName.Location = new System.Drawing.Point(8, 59);
            this.kryptonLabelInputName.Name = "kryptonLabelInputName";
            this.kryptonLabelInputName.Size = new System.Drawing.Size(78, 20);
            this.kryptonLabelInputName.TabIndex = 2;
            this.kryptonLabelInputName.Values.Text = "Input Name:";
            // 
            // kryptonLabelTargetName
            // 
            this.kryptonLabelTargetName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelTargetName.Location = new System.Drawing.Point(8, 110);
            this.kryptonLabelTargetName.Name = "kryptonLabelTargetName";
            this.kryptonLabelTargetName.Size = new System.Drawing.Size(84, 20);
            this.kryptonLabelTargetName.TabIndex = 4;
            this.kryptonLabelTargetName.Values.Text = "Target Name:";
            // 
            // kryptonLabelTolerance
            // 
            this.kryptonLabelTolerance.Location = new System.Drawing.Point(8, 195);
            this.kryptonLabelTolerance.Name = "kryptonLabelTolerance";
            this.kryptonLabelTolerance.Size = new System.Drawing.Size(87, 20);
            this.kryptonLabelTolerance.TabIndex = 8;
            this.kryptonLabelTolerance.Values.Text = "Tolerance (%):";
            // 
            // textBoxTolerance
            // 
            this.textBoxTolerance.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxTolerance.Location = new System.Drawing.Point(8, 221);
            this.textBoxTolerance.Name = "textBoxTolerance";
            this.textBoxTolerance.Size = new System.Drawing.Size(297, 20);
            this.textBoxTolerance.TabIndex = 9;
            this.textBoxTolerance.TextChanged += new System.EventHandler(this.textBoxTolerance_TextChanged);
            // 
            // kryptonLabelCostObjectName
            // 
            this.kryptonLabelCostObjectName.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonLabelCostObjectName.Location = new System.Drawing.Point(8, 9);
            this.kryptonLabelCostObjectName.Name = "kryptonLabelCostObjectName";
            this.kryptonLabelCostObjectName.Size = new System.Drawing.Size(113, 20);
            this.kryptonLabelCostObjectName.TabIndex = 0;
            this.kryptonLabelCostObjectName.Values.Text = "Cost Object Name:";
            // 
            // kryptonComboBoxCostObjectName
            // 
            this.kryptonComboBoxCostObjectName.DropDownStyle = ComboBoxStyle.DropDownList;
            this.kryptonComboBoxCostObjectName.DropDownWidth = 155;
            this.kryptonComboBoxCostObjectName.Location = new System.Drawing.Point(8, 32);
            this.kryptonComboBoxCostObjectName.Margin = new Padding(0);
            this.kryptonComboBoxCostObjectName.Name = "kryptonComboBoxCostObjectName";
            this.kryptonComboBoxCostObjectName.Size = new System.Drawing.Size(297, 21);
            this.kryptonComboBoxCostObjectName.TabIndex = 1;
            this.kryptonComboBoxCostObjectName.SelectedIndexChanged += new System.EventHandler(this.kryptonComboBoxCostObjectName_SelectedIndexChanged);
            // 
            // kryptonButtonOK
            // 
            this.kryptonButtonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonButtonOK.Location = new System.Drawing.Point(148, 323);
            this.kryptonButtonOK.Name = "kryptonButtonOK";
            this.kryptonButtonOK.Size = new System.Drawing.Size(76, 25);
            this.kryptonButtonOK.TabIndex = 12;
            this.kryptonButtonOK.Values.Text = "Run";
            this.kryptonButtonOK.Click += new System.EventHandler(this.kryptonButtonOK_Click);
            // 
            // kryptonButtonCancel
            // 
            this.kryptonButtonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.kryptonButtonCancel.Location = new System.Drawing.Point(235, 323);
            this.kryptonButtonCancel.Name = "kryptonButtonCancel";
            this.kryptonButtonCancel.Size = new System.Drawing.Size(70, 25);
            this.kryptonButtonCancel.TabIndex = 13;
            this.kryptonButtonCancel.Values.Text = "Cancel";
            this.kryptonButtonCancel.Click += new System.EventHandler(this.kryptonButtonCancel_Click);
            // kryptonLabelIterations
            // 
            this.kryptonLabelIterations.Location = new System.Drawing.Point(8, 256);
            this.kryptonLabelIterations.Name = "kryptonLabelIterations";
            this.kryptonLabelIterations.Size = new System.Drawing.Size(64, 20);
            this.kryptonLabelIterations.TabIndex = 10;
            this.kryptonLabelIterations.Values.Text = "Iterations:";
            // 
            // textBoxIterations
            // 
            this.textBoxIterations.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
            | System.Windows.Forms.AnchorStyles.Right)));
            this.textBoxIterations.Location = new System.Drawing.Point(8, 280);
            this.textBoxIterations.Name = "textBoxIterations";
            this.textBoxIterations.Size = new System.Drawing.Size(297, 20);
            this.textBoxIterations.TabIndex = 11;
            this.textBoxIterations.TextChanged += new System.EventHandler(this.textBoxIterations_TextChanged);
            this.textBoxIterations.KeyPress += new KeyPressEventHandler(this.textBoxIterations_KeyPress);
            // 
            // CalibrateFindingsForm
            // 
            this.Size = new System.Drawing.Size(317, 362);
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(317, 362);
            this.Controls.Add(this.textBoxIterations);
            this.Controls.Add(this.kryptonLabelIterations);
            this.Controls.Add(this.kryptonButtonCancel);
            this.Controls.Add(this.kryptonButtonOK);
            this.Controls.Add(this.kryptonLabelCostObjectName);
            this.Controls.Add(this.kryptonLabelTargetName);
            this.Controls.Add(this.kryptonComboBoxTargetName);
            this.Controls.Add(this.kryptonLabelInputName);
            this.Controls.Add(this.kryptonLabelTolerance);
            this.Controls.Add(this.textBoxTolerance);
            this.Controls.Add(this.kryptonComboBoxCostObjectName);
            this.Controls.Add(this.kryptonComboBoxInputName);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "CalibrateFindingsForm";
            this.Text = "Calibrate Findings";
            ((ISupportInitialize)(this.kryptonComboBoxInputName)).EndInit();
            ((ISupportInitialize)(this.kryptonComboBoxTargetName)).EndInit();
            ((ISupportInitialize)(this.kryptonComboBoxCostObjectName)).EndInit();
            this.ResumeLayout(false);
        }

        /// <summary>
        /// Header names here must match the names FromExcelWorksheet requires, or a written sheet
        /// cannot be read back.
        /// </summary>
        public static DataTable CreateNameValueDataTable()
        {
            return new DataTable()
            {
                Columns =
                {
                    { "ColumnName", typeof(string) },
                    { "CostObjectName", typeof(string) },
                    { "InputName", typeof(string) },
                    { "TargetName", typeof(string) },
                    { "Tolerance", typeof(string) },
                    { "Iterations", typeof(string) }
                }
            };
        }

        /// <summary>
        /// Header names here must match the names StatusFromExcelWorksheet requires.
        /// </summary>
        public static DataTable CreateStatusDataTable()
        {
            return new DataTable()
            {
                Columns =
                {
                    { "ColumnName", typeof(string) },
                    { "RowId", typeof(string) },
                    { "StatusCode", typeof(string) },
                    { "Description", typeof(string) }
                }
            };
        }

        /// <summary>
        /// Writes one row per calibrated column with its cost object, input, target, tolerance and
        /// iterations, starting at the given range; a null range writes nothing.
        /// </summary>
        public void ToExcelWorksheet(IRange range)
        {
            if (range == null)
            {
                return;
            }

            DataTable dt = CreateNameValueDataTable();
            foreach (KeyValuePair<string, FindingCalibrationContent> pair in m_colToCalibrationContent)
            {
                dt.Rows.Add(new object[]
                    {
                        pair.Key,
                        pair.Value.CostObjectName,
                        pair.Value.InputName,
                        pair.Value.TargetName,
                        pair.Value.Tolerance.ToString(),
                        pair.Value.Iterations
                    });
            }
            range.CopyFromDataTable(dt, SetDataFlags.None);
        }

        /// <summary>
        /// Writes one row per calibrated column and row id with the status and its description; an
        /// empty store writes only the headers.
        /// </summary>
        public void CalibStatusToExcelWorksheet(IRange range)
        {
            if (range == null)
            {
                return;
            }

            DataTable dt = CreateStatusDataTable();
            foreach (KeyValuePair<string, FindingCalibrationContent> pair in m_colToCalibrationContent)
            {
                string colName = pair.Key;
                foreach (KeyValuePair<string, GlobalDefinitions.CalibrationStatus> pair2 in pair.Value.DataCalibrationStatus)
                {
                    string desc = pair.Value.DataCalibrationStatusDesc[pair2.Key];
                    dt.Rows.Add(new object[] {
                        colName, pair2.Key, pair2.Value, desc
                    });
                }
            }
            range.CopyFromDataTable(dt, SetDataFlags.None);
        }

        /// <summary>
        /// Replaces every stored calibration with the rows of the range. The store is cleared
        /// before the sheet is checked, so a sheet missing any required header leaves it empty.
        /// Rows without a column name are skipped; non-numeric tolerance or iterations throw, and a
        /// repeated column name throws from Dictionary.Add. Must run before
        /// StatusFromExcelWorksheet, which attaches statuses only to columns that exist here.
        /// </summary>
        public void FromExcelWorksheet(IRange range)
        {
            if (range == null)
            {
                return;
            }
            if (m_importingCalibrationsHandled)
            {
                return;
            }
            m_colToCalibrationContent.Clear();
            var dataSet = range.GetDataSet(GetDataFlags.FormattedText);
            if ((dataSet == null) || (dataSet.Tables.Count == 0))
            {
                return;
            }
            var dataTable = dataSet.Tables[0];
            if (dataTable == null)
            {
                return;
            }
            if (
                (dataTable.Columns.IndexOf("ColumnName") < 0) ||
                (dataTable.Columns.IndexOf("CostObjectName") < 0) ||
                (dataTable.Columns.IndexOf("InputName") < 0) ||
                (dataTable.Columns.IndexOf("TargetName") < 0) ||
                (dataTable.Columns.IndexOf("Tolerance") < 0) ||
                (dataTable.Columns.IndexOf("Iterations") < 0))
            {
                return;
            };

            foreach (DataRow row in dataTable.Rows)
            {
                string colName = row["ColumnName"].ToString();
                string CostObjectName = row["CostObjectName"].ToString();
                string InputName = row["InputName"].ToString();
                string TargetName = row["TargetName"].ToString();
                object Tolerance = row["Tolerance"];
                object Iterations = row["Iterations"];

                if ((colName == null) || (colName.Length == 0)) { continue; }
                FindingCalibrationContent fci = new FindingCalibrationContent()
                {
                    CostObjectName = CostObjectName,
                    InputName = InputName,
                    TargetName = TargetName,
                    Tolerance = Convert.ToDouble(Tolerance.ToString()),
                    Iterations = Convert.ToInt32(Iterations.ToString())
                };
                m_colToCalibrationContent.Add(colName, fci);
                // Becomes the current content only if there is none, so it is the first imported
                // row in that case.
                if (m_findingCalibContent == null)
                {
                    m_findingCalibContent = fci.Copy();
                }
            }
        }

        /// <summary>
        /// Reads status rows and attaches each one to every new row id whose mapped old id equals
        /// the sheet's RowId. E.g. map {"n1"→"o7"} and a row with RowId "o7" stores that status
        /// under "n1". Codes matching the enum names NotFoundValue or NotRun map to those values;
        /// anything else is FoundValue. Unmapped ids and unknown columns add nothing, and the first
        /// status for a new id wins.
        /// </summary>
        public void StatusFromExcelWorksheet(IRange range)
        {
            if (range == null)
            {
                return;
            }
            var dataSet = range.GetDataSet(GetDataFlags.FormattedText);
            if ((dataSet == null) || (dataSet.Tables.Count == 0))
            {
                return;
            }
            var dataTable = dataSet.Tables[0];
            if (dataTable == null)
            {
                return;
            }
            if (
                (dataTable.Columns.IndexOf("ColumnName") < 0) ||
                (dataTable.Columns.IndexOf("RowId") < 0) ||
                (dataTable.Columns.IndexOf("StatusCode") < 0) ||
                (dataTable.Columns.IndexOf("Description") < 0))
            {
                return;
            };

            foreach (DataRow row in dataTable.Rows)
            {
                string colName = row["ColumnName"].ToString();
                string origRowId = row["RowId"].ToString();
                string status = row["StatusCode"].ToString();
                string desc = row["Description"].ToString();
                if ((colName == null) || (colName.Length == 0)) { continue; }
                GlobalDefinitions.CalibrationStatus calibStatus = GlobalDefinitions.CalibrationStatus.FoundValue;
                if (status == GlobalDefinitions.CalibrationStatus.NotFoundValue.ToString())
                {
                    calibStatus = GlobalDefinitions.CalibrationStatus.NotFoundValue;
                } else if (status == GlobalDefinitions.CalibrationStatus.NotRun.ToString())
                {
                    calibStatus = GlobalDefinitions.CalibrationStatus.NotRun;
                }
                if (!m_colToCalibrationContent.ContainsKey(colName))
                {
                    continue;
                }
                #region statuses based on id map
                foreach (KeyValuePair<string, string> pair in m_rowIdMap)
                {
                    if ((pair.Value == origRowId) &&
                        !m_colToCalibrationContent[colName].DataCalibrationStatus.ContainsKey(pair.Key))
                    {
                        m_colToCalibrationContent[colName].DataCalibrationStatus.Add(pair.Key, calibStatus);
                        m_colToCalibrationContent[colName].DataCalibrationStatusDesc.Add(pair.Key, desc);
                    }
                }
                #endregion statuses based on id map
            }
        }

        /// <summary>
        /// Opens the workbook only if its active sheet is "Calibrations" or "Status", then imports
        /// the calibrations before the statuses because the status import depends on them.
        /// </summary>
        public void FillFromExcelFile(string excelFilePath)
        {
            if (string.IsNullOrEmpty(excelFilePath))
            {
                return;
            }
            if (!System.IO.File.Exists(excelFilePath))
            {
                return;
            }
            IWorkbook book = Factory.GetWorkbook(excelFilePath);
            var sheet = book.ActiveWorksheet;
            if ((sheet.Name != "Calibrations") && (sheet.Name != "Status"))
            {
                book.Close();
                return;
            }

            sheet = book.Worksheets["Calibrations"];
            FromExcelWorksheet(sheet.UsedRange);
            sheet = book.Worksheets["Status"];
            StatusFromExcelWorksheet(sheet.UsedRange);

            book.Close();
        }

        /// <summary>
        /// Keeps the cached cost object definition list but clears the input and target lists,
        /// stored calibrations, id map and selection, then starts with empty content objects.
        /// </summary>
        public void ClearOnCloseProject()
        {
            ClearInputsMetrics();
            m_colToCalibrationContent.Clear();
            m_rowIdMap.Clear();
            m_prevCOName = "";
            m_findingCalibContent = null;
            m_prevFindingCalibContent = null;
            kryptonComboBoxCostObjectName.SelectedItem = null;
            m_rerun = false;
            m_findingCalibContent = new FindingCalibrationContent();
            m_prevFindingCalibContent = new FindingCalibrationContent();
        }

        /// <summary>
        /// A new id keeps its first mapping; later calls with the same new id are ignored.
        /// </summary>
        public void AddIdMapEntry(string newId, string oldId)
        {
            if (!m_rowIdMap.ContainsKey(newId))
            {
                m_rowIdMap.Add(newId, oldId);
            }
        }

        /// <summary>
        /// These setters change the controls directly, so the change and text handlers re-evaluate
        /// the OK button; a name that is not in a list may leave it unselected.
        /// </summary>
        public void SetCostObject(string coName)
        {
            this.kryptonComboBoxCostObjectName.SelectedItem = coName;
        }

        public void SetInputName(string inputName)
        {
            this.kryptonComboBoxInputName.SelectedItem = inputName;
        }

        public void SetTargetName(string targetName)
        {
            this.kryptonComboBoxTargetName.SelectedItem = targetName;
        }

        public void SetTolerance(string toleranceValue)
        {
            this.textBoxTolerance.Text = toleranceValue;
        }

        public void SetIterations(string iterationsValue)
        {
            this.textBoxIterations.Text = iterationsValue;
        }

        /// <summary>
        /// Stored as text and parsed only when Run starts; an empty value falls back to the default
        /// period.
        /// </summary>
        public void SetProjectStartDate(string dateValue)
        {
            this.startDate = dateValue;
        }

        public void SetProjectEndDate(string dateValue)
        {
            this.endDate = dateValue;
        }
    }
}
