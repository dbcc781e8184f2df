using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using System.Data.OleDb ;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

using SpreadsheetGear;
using SpreadsheetGear.Windows.Forms;
using ComponentFactory.Krypton.Toolkit;
using ComponentFactory.Krypton.Docking;
using ComponentFactory.Krypton.Navigator;
using ComponentFactory.Krypton.Ribbon;
using ComponentFactory.Krypton.Workspace;

namespace EvroRix
{
    using Kind = GlobalDefinitions.Kind;

    /// <summary>
    /// Form that hosts the workbook view and the validation grid. Its public getters expose the
    /// inner controls, and its public handlers (CellValueChanged, ButtonActionClicked,
    /// NormalizeAll, CellBeginEdit) can be driven without the UI. Validation state in m_isValid and
    /// m_validationAction is rebuilt on each ValidateAll pass, while the project's Temp containers
    /// carry state across passes until CloseLogic either consumes or clears them.
    /// </summary>
    public class ImportValidationForm : KryptonForm
    {
        /// <summary>
        /// Signature of the event raised from CloseLogic after an import; the sender is this form
        /// and the arguments are always empty.
        /// </summary>
        public delegate void ImportValidationFormClosedEventHandler(object sender, EventArgs e);
        /// <summary>
        /// Raised only when the result was valid, the OK action was chosen, and
        /// GenerateImportSource has run; cancelled or invalid closes do not raise it.
        /// GenerateImportSource sets DialogResult to Cancel if building the import source throws
        /// and the event is still raised, so subscribers read DialogResult to learn whether the
        /// data set was built.
        /// </summary>
        public event ImportValidationFormClosedEventHandler OnImportValidationFormClosed;

        /// <summary>
        /// Columns that must be present, with a found flag. ValidateColumnHeaders resets each flag
        /// to false, ValidateColumnHeader sets it when the column is met, and any flag still false
        /// becomes a 'Missing Required Column' row. ValidateCell also reports blank cells in these
        /// columns.
        /// </summary>
        Dictionary<string, bool> m_requiredColumnsDict = new Dictionary<string, bool> { { "Name", false } };
        SpreadsheetGear.Color m_deafultCellColor = SpreadsheetGear.Colors.Transparent;
        SpreadsheetGear.Color m_invalidColumnHeaderColor = SpreadsheetGear.Colors.Orange;
        SpreadsheetGear.Color m_invalidCellColor = SpreadsheetGear.Colors.Red;

        /// <summary>
        /// Reserved header names already met once in the current header pass. The first Id, Name,
        /// Definition Name, Level, Worksheet Set or RowTempId column is skipped by the header
        /// checks, and ValidateCells leaves those columns unchecked unless the name is also
        /// required.
        /// </summary>
        List<string> m_skippedColumnNameList = new List<string>();
        /// <summary>
        /// Header texts of columns merged away by MergeColumns; MassageData deletes them by name
        /// only after every group is merged, so the column indexes stored in the merge groups stay
        /// correct while copying.
        /// </summary>
        List<string> m_columnNameToDeleteList = new List<string>();

        /// <summary>
        /// Path of the workbook to import; empty when the data comes from m_importDataTable.
        /// </summary>
        string m_importFileName = "";

        /// <summary>
        /// Verdict of the last validation: ResetVariablesBeforeValidation sets it to true, each
        /// detected problem sets it to false, and CloseLogic sets it to false after every close.
        /// </summary>
        bool m_isValid;

        /// <summary>
        /// Per-property rows (name, group, value type, unit) built by ValidateColumnHeaders and
        /// copied into the import data set by GenerateImportSource. The table is case-sensitive
        /// with Name as primary key, so names differing only in case are separate keys while an
        /// exact repeat makes Rows.Add throw.
        /// </summary>
        DataTable m_propertyTable;
        /// <summary>
        /// Header problems shown for FixHeaders; m_dataTable holds cell problems for FixData and
        /// m_normalizationTable holds unit-conversion columns for Normalize. All three share one
        /// schema keyed on Coordinates, so a second row for the same address makes Rows.Add throw.
        /// </summary>
        DataTable m_headerTable;
        DataTable m_dataTable;
        DataTable m_normalizationTable;

        // key: Id value: rowIndex
        Dictionary<string, int> m_IdToRowIndexDict = new Dictionary<string, int>();
        /// <summary>
        /// Maps each mangled property name produced by MangleColumnName to the name written in the
        /// file; GenerateImportSource reads it to restore the file's names for workbook sources.
        /// </summary>
        Dictionary<string, string> m_mangledNameToOriginalNameDict = new Dictionary<string, string>();
        /// <summary>
        /// Definition each header had when its first edit began, keyed by parsed property name.
        /// CheckKindChanges and CheckDataTypeChanges compare the current header with it; once a
        /// change is applied the entry is removed or its Kind updated in place.
        /// </summary>
        Dictionary<string, UnitConversion> m_propertyNameToUNCDict = new Dictionary<string, UnitConversion>();
        /// <summary>
        /// Current step of the correction workflow; always assigned through the ValidationAction
        /// property so the label and action button follow it.
        /// </summary>
        GlobalDefinitions.ValidationAction m_validationAction;
        /// <summary>
        /// The 'Cost Objects' worksheet under validation; every later step reads and writes this
        /// sheet rather than whichever sheet is active.
        /// </summary>
        IWorksheet m_costObjectsWS;
        /// <summary>
        /// DataTable source. When non-null, the workbook-only steps (Id column creation,
        /// MassageData, and name restoring in GenerateImportSource) are skipped.
        /// </summary>
        DataTable m_importDataTable;
        /// <summary>
        /// Result exposed through the DialogResult property; GenerateImportSource sets it to OK on
        /// success and to Cancel on failure, and CloseLogic sets Cancel on every non-import close.
        /// </summary>
        DialogResult m_dr;
        /// <summary>
        /// Arguments of the last CellEndEdit, kept so CorrectDefinition can replace the entry
        /// reported by the view when it rewrites a header.
        /// </summary>
        CellEndEditEventArgs m_e;
        /// <summary>
        /// Set only by the OK action; CloseLogic needs it together with m_isValid to build the
        /// import source, and clears it afterwards.
        /// </summary>
        bool m_OKButtonClicked;

        /// <summary>
        /// Read-only view of m_isValid; after any close it reads false, because CloseLogic clears
        /// it.
        /// </summary>
        public bool IsValid
        {
            get
            {
                return m_isValid;
            }
        }

        /// <summary>
        /// These getters hand out the inner controls so callers can drive or inspect the form; this
        /// class itself wraps sheet changes in GetLock/ReleaseLock on the workbook view.
        /// </summary>
        public WorkbookView GetWorkbookView()
        {
            return workbookViewDataGrid;
        }

        public KryptonDataGridView GetValidationDataGridView()
        {
            return kryptonDataGridViewValidation;
        }

        public KryptonButton GetActionButton()
        {
            return kryptonButtonAction;
        }

        public KryptonButton GetCancelButton()
        {
            return kryptonButtonCancel;
        }

        public GlobalDefinitions.ValidationAction ValidationAction
        {
            get
            {
                return m_validationAction;
            }
            set
            {
                m_validationAction = value;
                // The label always shows the text GlobalDefinitions.ValidationActionString gives
                // for the current action.
                kryptonLabelValidationErrorCorrection.Text = GlobalDefinitions.ValidationActionString[m_validationAction];

                // Only OK and Normalize get a visible button; for FixHeaders, FixData, None and
                // any other value it is hidden, and header corrections are made by editing the
                // sheet directly.
                if (m_validationAction == GlobalDefinitions.ValidationAction.OK ||
                    m_validationAction == GlobalDefinitions.ValidationAction.Normalize)
                {
                    kryptonButtonAction.Text = GlobalDefinitions.ValidationActionString[m_validationAction];
                    kryptonButtonAction.Visible = true;
                }
                else
                {
                    kryptonButtonAction.Visible = false;
                }
            }
        }

        /// <summary>
        /// Declared without override, so it hides Form.ShowDialog only when called through this
        /// type. With no ApplicationSpace.Owner the form runs modally; otherwise it is only made
        /// visible and the call returns at once, so the outcome comes from
        /// OnImportValidationFormClosed or DialogResult rather than from the return.
        /// </summary>
        public void ShowDialog()
        {
            if (ApplicationSpace.Owner == null)
            {
                base.ShowDialog();
            }
            else
            {
                this.Visible = true;
            }
        }

        public string ImportFileName
        {
            get
            {
                return this.m_importFileName;
            }
            set
            {
                // Setting a path drops any DataTable source and validates immediately; an empty
                // path with no table makes RunValidate do nothing.
                this.m_importFileName = value;
                m_importDataTable = null;
                RunValidate();
            }
        }

        public DataTable ImportDataTable
        {
            get
            {
                return this.m_importDataTable;
            }
            set
            {
                // Setting a table clears the file name, so RunValidate takes the DataTable branch;
                // setting null leaves both sources empty and RunValidate returns without work.
                this.m_importDataTable = value;
                this.m_importFileName = "";
                RunValidate();
            }
        }

        /// <summary>
        /// Reads and writes only m_dr. Because it hides the Form property, assigning it through
        /// this type does not touch the base DialogResult and does not close the form.
        /// </summary>
        public DialogResult DialogResult
        {
            get
            {
                return m_dr;
            }

            set
            {
                this.m_dr = value;
            }
        }

        /// <summary>
        /// InitializeComponent must run first: SetDefaultValues sets ValidationAction and binds the
        /// grid, which need the controls it creates.
        /// </summary>
        public ImportValidationForm()
        {
            InitializeComponent();
            SetDefaultValues();
            // Replaces the icon InitializeComponent loaded with the application's main icon.
            this.Icon = (System.Drawing.Icon)ApplicationSpace.ApplicationResource.GetObject("MainIcon");
        }

        /// <summary>
        /// Puts the form in its empty state: no action, fresh tables, issue grid bound to the
        /// header table and shown, since m_isValid starts false.
        /// </summary>
        private void SetDefaultValues()
        {
            ValidationAction = GlobalDefinitions.ValidationAction.None;
            CreateDataTables();
            EnableDisableControls();
            kryptonDataGridViewValidation.DataSource = m_headerTable;
            m_skippedColumnNameList.Clear();
            m_columnNameToDeleteList.Clear();
        }

        private void CreateDataTables()
        {
            CreateValidationDataTables();
            CreatePropertyTable();
        }

        /// <summary>
        /// Builds the header-issue schema and clones it for data and normalization issues; the
        /// CellInfo column carries the parsed cell info that FixHeaders and FixData read back.
        /// </summary>
        private void CreateValidationDataTables()
        {
            m_headerTable = new DataTable();
            m_dataTable = new DataTable();
            m_normalizationTable = new DataTable();

            m_headerTable.Columns.Add("Coordinates", typeof(string));
            m_headerTable.Columns.Add("Value", typeof(string));
            m_headerTable.Columns.Add("Error Detail", typeof(string));
            m_headerTable.Columns.Add("Suggested Fix", typeof(string));
            m_headerTable.Columns.Add("CellInfo", typeof(GlobalDefinitions.SpreadSheetGearCellInfo));
            // Add a primary key
            m_headerTable.PrimaryKey = new DataColumn[1] { m_headerTable.Columns["Coordinates"] };

            // Clone copies the columns and primary key but no rows, so the three issue tables
            // always share one schema.
            m_dataTable = m_headerTable.Clone();
            m_normalizationTable = m_headerTable.Clone();
        }

        /// <summary>
        /// Named 'Properties' because GenerateImportSource adds a copy of it to the import data set
        /// beside the cost objects table.
        /// </summary>
        private void CreatePropertyTable()
        {
            m_propertyTable = new DataTable();
            m_propertyTable.CaseSensitive = true;

            m_propertyTable.TableName = "Properties";
            m_propertyTable.Columns.Add("Name", typeof(string));
            m_propertyTable.Columns.Add("Group Name", typeof(string));
            m_propertyTable.Columns.Add("Group Number", typeof(int));
            m_propertyTable.Columns.Add("Input Name Reference", typeof(string));
            m_propertyTable.Columns.Add("Output Name Reference", typeof(string));
            m_propertyTable.Columns.Add("ValueType", typeof(string));
            m_propertyTable.Columns.Add("DataUnit", typeof(string));

            // Add a primary key
            m_propertyTable.PrimaryKey = new DataColumn[1] { m_propertyTable.Columns["Name"] };
        }

        /// <summary>
        /// Empties rows but keeps the table objects, so the grid bindings and schemas survive
        /// between validations.
        /// </summary>
        private void ClearDataTables()
        {
            //just clear the rows
            m_headerTable.Clear();
            m_dataTable.Clear();
            m_normalizationTable.Clear();

            m_propertyTable.Clear();
        }

        /// <summary>
        /// A valid result hides the issue grid and its label, leaving only the sheet and the
        /// buttons; otherwise both are shown.
        /// </summary>
        private void EnableDisableControls()
        {
            if (m_isValid)
            {
                kryptonDataGridViewValidation.Visible = false;
                kryptonLabelValidationErrorCorrection.Visible = false;
            }
            else
            {
                kryptonDataGridViewValidation.Visible = true;
                kryptonLabelValidationErrorCorrection.Visible = true;
            }
        }

        /// <summary>
        /// Entry point after a source is set. Nothing happens until the workbook view exists and a
        /// file name or table is present. Structural problems found while loading stop before
        /// ValidateAll and leave the sheet locked, to be corrected in the source; otherwise a
        /// first-time ValidateAll runs. An exception thrown by loading or validation is reported as
        /// a single header row holding its message.
        /// </summary>
        private void RunValidate()
        {
            // Skipped while the view has not been created, or when both sources are empty.
            if (!(workbookViewDataGrid == null || (string.IsNullOrEmpty(m_importFileName) && m_importDataTable == null)))
            {
                try
                {
                    // A non-empty file name wins; the setters keep only one source set at a time.
                    if (m_importFileName != "")
                    {
                        SetActiveWorkbookAndRequiredWorksheets(m_importFileName);
                    }
                    else
                    {
                        SetActiveWorkbookAndRequiredWorksheets(m_importDataTable);
                    }

                    // Rows here mean the load found a problem, such as a missing sheet or
                    // misplaced header, that can only be corrected in the source file.
                    if (m_headerTable.Rows.Count > 0)
                    {
                        ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                        m_isValid = false;
                        UpdateDataSource();
                        EnableDisableControls();
                        return;
                    }
                    else
                    {
                        ValidateAll(true);
                    }
                }
                catch (System.Exception e)
                {
                    m_isValid = false;
                    // Empty coordinates make JumpToColumn ignore clicks on this row.
                    m_headerTable.Rows.Add("", "", e.Message, "Please follow the instruction to fix your file first, then reimport it.");
                    ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                    UpdateDataSource();
                    EnableDisableControls();
                }
            }
        }

        /// <summary>
        /// Opens the file in the current culture and makes it the view's workbook, then requires a
        /// 'Cost Objects' sheet and a header block anchored at A1. On success it ensures an Id
        /// column, indexes rows by Id, sizes and hides columns, protects the data rows and
        /// activates the sheet. Either structural failure adds a header row and locks the whole
        /// active sheet; m_costObjectsWS stays null only when the sheet is missing.
        /// </summary>
        private void SetActiveWorkbookAndRequiredWorksheets(string excelFileName)
        {
            workbookViewDataGrid.GetLock();
            try
            {
                // Cleared first so a failed load cannot leave the previous workbook's sheet in
                // place; AdjustWorksheets sets it again.
                m_costObjectsWS = null;
                IWorkbook wb = Factory.GetWorkbook(excelFileName, System.Globalization.CultureInfo.CurrentCulture);
                workbookViewDataGrid.ActiveWorkbook = wb;

                if (CheckCostObjectsWorksheetExists())
                {
                    AdjustWorksheets();
                }
                else
                {
                    // The active sheet is whichever one the workbook opened on; its A1 address and
                    // name locate the problem in the grid.
                    m_headerTable.Rows.Add(workbookViewDataGrid.ActiveWorksheet.Cells[0, 0].Address, workbookViewDataGrid.ActiveWorksheet.Name, "Missing 'Cost Objects' Worksheet", "The validation form is locked. Please add a 'Cost Objects' worksheet to this file and then reimport it.");

                    LockWholeSheet(workbookViewDataGrid.ActiveWorksheet);

                    return;
                }

                // header must be the first range at A1 and contiguous
                if (!CheckCurrentRegion())
                {
                    m_headerTable.Rows.Add(workbookViewDataGrid.ActiveWorksheet.Cells[0, 0].Address, "", "The header row must be the first row containing contiguous non-empty cells, starting from the leftmost!", "The validation form is locked. Please fix the file and reimport it.");
                    LockWholeSheet(workbookViewDataGrid.ActiveWorksheet);
                    return;
                }

                // Must follow CheckCurrentRegion: inserting column A is only right because the
                // block is known to start at A1, and BuildIdToRowIndexDict throws if no Id column
                // exists afterwards.
                CreateIdColumnIfNeeded(m_costObjectsWS.Cells.CurrentRegion);
                BuildIdToRowIndexDict();
                AutoFitColumns();
                HideIdColumn();
                // Protects everything below the header and leaves non-reserved header cells
                // editable, which is how the user corrects definitions.
                LockCellsInSheet(m_costObjectsWS, true);

                workbookViewDataGrid.ActiveWorksheet = m_costObjectsWS;
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
        }

        /// <summary>
        /// Copies the table into Sheet1 of a new workbook starting at A1, with its column names as
        /// the header row, and renames the sheet to the table's name, so the 'Cost Objects' check
        /// passes only when TableName is that name (trimmed, any case). No Id column is created on
        /// this path; BuildIdToRowIndexDict throws unless the table already has an Id column.
        /// </summary>
        private void SetActiveWorkbookAndRequiredWorksheets(DataTable dataTable)
        {
            workbookViewDataGrid.GetLock();
            try
            {
                m_costObjectsWS = null;
                IWorkbook wb = Factory.GetWorkbook(System.Globalization.CultureInfo.CurrentCulture);
                m_costObjectsWS = wb.Worksheets["Sheet1"];
                m_costObjectsWS.Name = dataTable.TableName;
                m_costObjectsWS.Cells["A1"].CopyFromDataTable(dataTable, SpreadsheetGear.Data.SetDataFlags.None);
                workbookViewDataGrid.ActiveWorkbook = wb;

                if (CheckCostObjectsWorksheetExists())
                {
                    AdjustWorksheets();
                }
                else
                {
                    m_headerTable.Rows.Add(m_costObjectsWS.Cells[0, 0].Address, m_costObjectsWS.Name, "Missing 'Cost Objects' Worksheet", "Please add a 'Cost Objects' worksheet to this file and then reimport it.");
                    LockWholeSheet(m_costObjectsWS);
                    return;
                }

                BuildIdToRowIndexDict();
                AutoFitColumns();
                HideIdColumn();
                LockCellsInSheet(m_costObjectsWS, true);

                workbookViewDataGrid.ActiveWorksheet = m_costObjectsWS;
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
        }

        /// <summary>
        /// Turns off wrapping so AutoFit sizes columns to single-line text, then hides the Id
        /// column.
        /// </summary>
        private void AutoFitColumns()
        {
            m_costObjectsWS.Cells.CurrentRegion.WrapText = false;
            m_costObjectsWS.Cells.CurrentRegion.EntireColumn.AutoFit();
            HideIdColumn();
        }

        /// <summary>
        /// Accepts the sheet only when the block around A1 starts at A1, the used range also starts
        /// at A1, and no non-empty header cell lies right of the block inside the used range.
        /// Example: block A1:C5 and used range A1:E9 with text in E1 gives false, because a gap in
        /// row 1 would split the header; with E1 and D1 empty and only E9 filled it gives true.
        /// </summary>
        private bool CheckCurrentRegion()
        {
            IRange currentRegion = m_costObjectsWS.Cells.CurrentRegion;
            IRange usedRange = m_costObjectsWS.UsedRange;
            if (currentRegion.Row != 0 || currentRegion.Column != 0)
            {
                return false;
            }

            if (usedRange.Row != 0 || usedRange.Column != 0)
            {
                return false;
            }

            if (usedRange.ColumnCount > currentRegion.ColumnCount)
            {
                foreach (IRange range in m_costObjectsWS.Cells[0, currentRegion.ColumnCount, 0, usedRange.ColumnCount - 1].Cells)
                {
                    if (range.Value != null && range.Value.ToString() != "")
                    {
                        return false;
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// Sheet names are trimmed and compared case-insensitively, so ' cost objects ' also
        /// counts.
        /// </summary>
        bool CheckCostObjectsWorksheetExists()
        {
            bool exists = false;

            foreach (IWorksheet ws in workbookViewDataGrid.ActiveWorkbook.Worksheets)
            {
                if (string.Compare(ws.Name.Trim(), "Cost Objects", true) == 0)
                {
                    exists = true;
                    break;
                }
            }

            return exists;
        }

        /// <summary>
        /// Renames the matching sheet to exactly 'Cost Objects', shows it and stores it in
        /// m_costObjectsWS, and hides every other sheet so the view shows only the sheet under
        /// validation. If several sheets match, the last one enumerated becomes m_costObjectsWS.
        /// </summary>
        private void AdjustWorksheets()
        {
            foreach (IWorksheet ws in workbookViewDataGrid.ActiveWorkbook.Worksheets)
            {
                if (string.Compare(ws.Name.Trim(), "Cost Objects", true) == 0)
                {
                    ws.Name = "Cost Objects";
                    ws.Visible = SheetVisibility.Visible;
                    m_costObjectsWS = ws;
                    m_costObjectsWS.Cells.Columns.AutoFit();
                }
                else
                {
                    ws.Visible = SheetVisibility.Hidden;
                }
            }
        }

        /// <summary>
        /// Does nothing on an already protected sheet, so callers needing fresh lock flags call
        /// UnlockCellsInSheet first, as MassageData, UpdateDataGrid and Normalize do. With
        /// startFromHeader true, reserved header cells become locked grey italic and other headers
        /// unlocked black; with false the header row keeps its state. Data rows are then locked and
        /// greyed and protection turned on, leaving only unlocked headers editable.
        /// </summary>
        private void LockCellsInSheet(IWorksheet worksheet, bool startFromHeader)
        {
            workbookViewDataGrid.GetLock();
            try
            {
                if (worksheet.ProtectContents == true)
                {
                    return;
                }
                // Sizes come from the block around A1, so columns past a blank header cell are not
                // touched.
                int rowCount = worksheet.Cells.CurrentRegion.RowCount;
                int colCount = worksheet.Cells.CurrentRegion.ColumnCount;

                int headerRowIndex = 0;
                if (startFromHeader == false)
                {
                    headerRowIndex = 1;
                }

                if (headerRowIndex == 0)
                {
                    for (int colIndex = 0; colIndex < colCount; colIndex++)
                    {
                        IRange currentCell = worksheet.Cells[headerRowIndex, colIndex];
                        if (IsReservedColumnName(currentCell.Text))
                        {
                            currentCell.Locked = true;
                            currentCell.Font.Color = SpreadsheetGear.Colors.Gray;
                            currentCell.Font.Italic = true;
                        }
                        else
                        {
                            currentCell.Locked = false;
                            currentCell.Font.Color = SpreadsheetGear.Colors.Black;
                            currentCell.Font.Italic = false;
                        }
                    }
                }

                // Starts at row 1, so the header row is never part of this range.
                IRange cellsAfterHeader = worksheet.Cells.Range[1, 0, rowCount - 1, colCount];
                cellsAfterHeader.Font.Color = SpreadsheetGear.Colors.Gray;
                cellsAfterHeader.Font.Italic = true;
                cellsAfterHeader.Locked = true;

                worksheet.ProtectContents = true;
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
        }

        /// <summary>
        /// Turns protection off and unlocks the data rows but leaves each header cell's Locked flag
        /// alone, so header locks survive a later LockCellsInSheet with startFromHeader false.
        /// </summary>
        private void UnlockCellsInSheet(IWorksheet worksheet)
        {
            workbookViewDataGrid.GetLock();
            try
            {
                int rowCount = worksheet.Cells.CurrentRegion.RowCount;
                int colCount = worksheet.Cells.CurrentRegion.ColumnCount;
                worksheet.ProtectContents = false;
                worksheet.Cells[1, 0, rowCount - 1, colCount - 1].Locked = false;
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
        }

        /// <summary>
        /// Exact, case-sensitive match on the six structural column names; these headers are not
        /// parsed as property definitions by the massaging, kind and type checks, and
        /// LockCellsInSheet locks them grey.
        /// </summary>
        bool IsReservedColumnName(string name)
        {
            if (name == "Id" ||
                name == "Level" ||
                name == "Name" ||
                name == "Definition Name" ||
                name == "Worksheet Set" ||
                name == "RowTempId")
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Reconciles each header with the project's existing column of the same name. With the
        /// same kind, differing numeric types are converted through UpdateTempContainersAndModel, a
        /// non-numeric mismatch fails validation, and matching types with a different currency
        /// country, base year or unit queue every non-empty value in TempNormalizeDict; the header
        /// is then rewritten to the project's definition and locked. A different kind, or no
        /// existing column, only fills a missing currency base year. Returns false at the first
        /// inconvertible column, leaving later columns unprocessed.
        /// </summary>
        bool ChangeColumnUNCSameAsExistingProject(IRange range)
        {
            for (int i = 0; i < range.ColumnCount; i++)
            {
                IRange columnHeader = range.Cells[0, i];
                string header = columnHeader.Text;
                string nonMangledName = "";
                string valueTypeShortName = "";
                string unit = "";
                Kind kind = Kind.Attribute;
                ApplicationSpace.Workspace.ParseHeader(header, ref nonMangledName, ref valueTypeShortName, ref unit, ref kind);
                string unitWithoutCurrencyInfo = "";
                string countryCodeStr = "";
                DateTime economicBaseYear = DateTime.MinValue;
                string currencySymbol = "";
                // Currency units carry symbol, country code and base year; for other types these
                // stay empty and the base year stays MinValue.
                if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueTypeShortName))
                {
                    ApplicationSpace.Workspace.ParseCurrencyUnits(unit, ref currencySymbol, ref unitWithoutCurrencyInfo, ref countryCodeStr, ref economicBaseYear);
                }

                string columnName = nonMangledName.ToLower();
                // A null result means the project has no column of this name, which only triggers
                // the base-year default below.
                UnitConversion existingUNC = ApplicationSpace.Workspace.Project.GetUnitConversionByColumnName(nonMangledName);

                if (existingUNC != null)
                {
                    if (existingUNC.Kind == kind)
                    {
                        bool areRelatedCurrency = false;
                        if (existingUNC.ValueTypeShortName != valueTypeShortName)
                        {
                            // if both are numeric, try to convert
                            if (ApplicationSpace.Workspace.DataTypes.IsNumericType(existingUNC.ValueTypeShortName) &&
                                ApplicationSpace.Workspace.DataTypes.IsNumericType(valueTypeShortName))
                            {
                                //convert the import to existing project UNC or vice versa
                                UpdateTempContainersAndModel(nonMangledName, existingUNC);
                            }
                            else
                            {
                                string detail = "Same column \"" + nonMangledName + "\" exists in both this import and existing project, but have inconvertible data type. " +
                                    "This Import: \"" + valueTypeShortName + "\" " +
                                    "Existing Project: \"" + existingUNC.ValueTypeShortName + "\" " +
                                    "The validation form is locked.";
                                string suggestion = "Please fix your file to have the same data type as the one used in the project, then reimport it.";
                                m_headerTable.Rows.Add(columnHeader.Address, header, detail, suggestion);
                                this.ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                                m_isValid = false;
                                return false;
                            }
                        }
                        else
                        {
                            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueTypeShortName))
                            {
                                // A currency header without a base year is treated as the current
                                // year, both for the comparison and for the queued values.
                                // Example: same country and a project base year equal to the
                                // current year give no conversion.
                                if (economicBaseYear == DateTime.MinValue)
                                {
                                    economicBaseYear = System.DateTime.Now;
                                }
                                // Despite its name, areRelatedCurrency is also set for
                                // non-currency types when only the unit text differs; it means
                                // same type with different units.
                                if (countryCodeStr != existingUNC.CountryCode ||
                                    economicBaseYear.Year != existingUNC.EconomicBaseYear.Year)
                                {
                                    areRelatedCurrency = true;
                                }
                            }
                            else if (unit != existingUNC.Unit)
                            {
                                areRelatedCurrency = true;
                            }
                        }
                        if (areRelatedCurrency)
                        {
                            //convert each value to this imported UNC
                            for (int rowIndex = 1; rowIndex < m_costObjectsWS.Cells.CurrentRegion.RowCount; rowIndex++)
                            {
                                object value = m_costObjectsWS.Cells[rowIndex, i].Value;
                                if (value != null)
                                {
                                    UnitConversion currentUNC = new UnitConversion();
                                    currentUNC.ValueTypeShortName = valueTypeShortName;
                                    if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueTypeShortName))
                                    {
                                        currentUNC.Unit = currencySymbol;
                                    }
                                    else
                                    {
                                        currentUNC.Unit = unit;
                                    }
                                    currentUNC.CountryCode = countryCodeStr;
                                    currentUNC.EconomicBaseYear = economicBaseYear;
                                    currentUNC.Value = value;

                                    // Column 0 is read as the object's Guid;
                                    // CreateIdColumnIfNeeded puts Id there when it adds one, and
                                    // content that is not a Guid makes the constructor throw.
                                    Guid objectId = new Guid(m_costObjectsWS.Cells[rowIndex, 0].Value.ToString());
                                    if (ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(columnName))
                                    {
                                        if (!ApplicationSpace.Workspace.Project.TempNormalizeDict[columnName].ContainsKey(objectId))
                                        {
                                            ApplicationSpace.Workspace.Project.TempNormalizeDict[columnName].Add(objectId, currentUNC);
                                        }
                                    }
                                    else
                                    {
                                        Dictionary<Guid, UnitConversion> valueDict = new Dictionary<Guid, UnitConversion>();
                                        valueDict.Add(objectId, currentUNC);
                                        ApplicationSpace.Workspace.Project.TempNormalizeDict.Add(columnName, valueDict);
                                    }
                                }
                            }
                        }

                        //only change the imported, leave the existing one unchanged
                        if (columnHeader.Locked == false)
                        {
                            // Rewrites the header with the project's type, unit, country, year and
                            // kind, so later parsing of this column sees the project definition;
                            // locking it keeps the user from editing a header that must match the
                            // project, and ChangeCellColor greys it.
                            columnHeader.Value = ContructColumnNameWithUNCInfo(nonMangledName, existingUNC);
                            columnHeader.Locked = true;
                            ChangeCellColor(columnHeader);
                        }
                    }
                    else
                    {
                        //kind changed, treat it as a different column with potential EBY in the column header
                        CreateEBYIfMissing(columnHeader, nonMangledName, valueTypeShortName, economicBaseYear, currencySymbol, countryCodeStr, kind);

                        if (columnHeader.Locked == false)
                        {
                            columnHeader.Locked = true;
                            ChangeCellColor(columnHeader);
                        }
                    }
                }
                else
                {
                    // A column new to the project keeps its definition; only a missing currency
                    // base year is filled in.
                    CreateEBYIfMissing(columnHeader, nonMangledName, valueTypeShortName, economicBaseYear, currencySymbol, countryCodeStr, kind);
                }
            }

            // True means every column was reconciled; headers may still have been rewritten along
            // the way.
            return true;
        }

        /// <summary>
        /// Acts only on currency headers without a base year: it writes the header back with the
        /// current year and replaces entries in the temp definition maps that already hold this
        /// name. Input uses the input map, Metric the output map, and every other kind,
        /// CalibratedInput included, the attribute map. The parameter named unitWithoutCurrencyInfo
        /// receives the currency symbol from both callers and becomes the Unit. Entries are only
        /// replaced here, never added.
        /// </summary>
        void CreateEBYIfMissing(IRange cell, string propertyName, string valueTypeShortName, 
            DateTime economicBaseYear, string unitWithoutCurrencyInfo, string countryCodeStr, Kind kind)
        {
            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueTypeShortName) && economicBaseYear == DateTime.MinValue)
            {
                // DateTime is a value type, so this changes only the local copy, not the caller's
                // variable.
                economicBaseYear = System.DateTime.Now;

                UnitConversion currentUNC = new UnitConversion();
                currentUNC.ValueTypeShortName = valueTypeShortName;
                currentUNC.Unit = unitWithoutCurrencyInfo;
                currentUNC.CountryCode = countryCodeStr;
                currentUNC.EconomicBaseYear = economicBaseYear;
                currentUNC.Kind = kind;

                // Example: name P, type T, symbol S, country C, current year Y and kind Input give
                // 'P(T;S,C,Y;Input)'.
                cell.Value = ContructColumnNameWithUNCInfo(propertyName, currentUNC);

                // Temp maps by kind are keyed by the lower-case unmangled name, while
                // TempMangledColumnNameUNCDict below is keyed by the name as given, lower-cased.
                string columnName = ApplicationSpace.Workspace.Project.GetUnMangledColumnName(propertyName, true).ToLower();
                if (columnName == null)
                {
                    throw new System.Exception("Invalid column Name!!!");
                }

                if (kind == Kind.Input)
                {
                    if (ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.ContainsKey(columnName))
                    {
                        ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict[columnName] = currentUNC.Copy();
                    }
                }
                else if (kind == Kind.Metric)
                {
                    if (ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.ContainsKey(columnName))
                    {
                        ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict[columnName] = currentUNC.Copy();
                    }
                }
                else
                {
                    if (ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.ContainsKey(columnName))
                    {
                        ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict[columnName] = currentUNC.Copy();
                    }
                }

                if (ApplicationSpace.Workspace.Project.TempMangledColumnNameUNCDict.ContainsKey(propertyName.ToLower()))
                {
                    ApplicationSpace.Workspace.Project.TempMangledColumnNameUNCDict[propertyName.ToLower()] = currentUNC.Copy();
                }
            }
        }

        /// <summary>
        /// Moves a column's pending definition to destUNC. Each temp map that already holds the
        /// name receives a copy (input map for Input and CalibratedInput, output for Metric,
        /// attribute otherwise), the temp cost objects get the new data type, and every entry
        /// queued for the column in TempNormalizeDict is replaced by a copy of destUNC, so
        /// per-object source units recorded there are overwritten.
        /// </summary>
        void UpdateTempContainersAndModel(string mangledPropertyName, UnitConversion destUNC)
        {
            string nonMangledName = ApplicationSpace.Workspace.Project.GetUnMangledColumnName(mangledPropertyName, true);
            string lowerCaseNonMangledName = nonMangledName.ToLower();
            string lowerCaseMangledPropertyName = mangledPropertyName.ToLower();

            //update TempContainers
            if (destUNC.Kind == Kind.Input || destUNC.Kind == Kind.CalibratedInput)
            {
                if (ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.ContainsKey(lowerCaseNonMangledName))
                {
                    ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict[lowerCaseNonMangledName] = destUNC.Copy();
                }
            }
            else if (destUNC.Kind == Kind.Metric)
            {
                if (ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.ContainsKey(lowerCaseNonMangledName))
                {
                    ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict[lowerCaseNonMangledName] = destUNC.Copy();
                }
            }
            else
            {
                if (ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.ContainsKey(lowerCaseNonMangledName))
                {
                    ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict[lowerCaseNonMangledName] = destUNC.Copy();
                }
            }

            if (ApplicationSpace.Workspace.Project.TempMangledColumnNameUNCDict.ContainsKey(lowerCaseMangledPropertyName))
            {
                ApplicationSpace.Workspace.Project.TempMangledColumnNameUNCDict[lowerCaseMangledPropertyName] = destUNC.Copy();
            }

            //update Cost Object in TempContainers
            ApplicationSpace.Workspace.UpdateDataTypeInCostObjects(ApplicationSpace.Workspace.Project.TempCostObjects, nonMangledName, destUNC);

            //update TempNormalizeDict in TempContainers
            if (ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(lowerCaseMangledPropertyName))
            {
                Dictionary<Guid, UnitConversion> userValue = ApplicationSpace.Workspace.Project.TempNormalizeDict[lowerCaseMangledPropertyName];
                // Keys are taken into a list first so the loop does not assign into the dictionary
                // it is enumerating.
                List<Guid> keyList = new List<Guid>(userValue.Keys);
                foreach (Guid objectId in keyList)
                {
                    userValue[objectId] = destUNC.Copy();
                }
            }
        }


        /// <summary>
        /// Applies a kind edit on a header. If the temp map of the new kind already holds the name,
        /// a warning row asks for another kind and nothing moves. Otherwise the property is removed
        /// from every temp cost object, moved from the old kind's temp map to the new kind's map,
        /// and existingUNC.Kind is updated in place; since CheckKindChanges passes the object
        /// stored in m_propertyNameToUNCDict, the same change is not applied again on the next
        /// pass.
        /// </summary>
        void KindChanged(IRange columnHeader, string mangledPropertyName, UnitConversion existingUNC, UnitConversion destUNC)
        {
            string nonMangledName = ApplicationSpace.Workspace.Project.GetUnMangledColumnName(mangledPropertyName, true);
            string lowerCaseNonMangledName = nonMangledName.ToLower();
            string lowerCaseMangledPropertyName = mangledPropertyName.ToLower();

            if (existingUNC != null && destUNC.Kind != existingUNC.Kind)
            {
                bool sameColumnNameAlreadyExistsInTempContainer = false;

                if (destUNC.Kind == Kind.Input &&
                    ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.ContainsKey(lowerCaseNonMangledName))
                {
                    sameColumnNameAlreadyExistsInTempContainer = true;
                }
                else if (destUNC.Kind == Kind.Metric &&
                    ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.ContainsKey(lowerCaseNonMangledName))
                {
                    sameColumnNameAlreadyExistsInTempContainer = true;
                }
                else if (destUNC.Kind != Kind.Input && destUNC.Kind != Kind.CalibratedInput && destUNC.Kind != Kind.Metric &&
                    ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.ContainsKey(lowerCaseNonMangledName))
                {
                    sameColumnNameAlreadyExistsInTempContainer = true;
                }

                if (sameColumnNameAlreadyExistsInTempContainer)
                {
                    string detail = "Same columns \"" + nonMangledName + "\" with the same kind definition exist in this import.";
                    string suggestion = "Please change the kind definition.";

                    //just warning, need user action to change the kind
                    m_headerTable.Rows.Add(columnHeader.Address, columnHeader.Text, detail, suggestion);
                }
                else
                {
                    //update Cost Object in TempContainers
                    //remove
                    RemoveFromCostObjects(ApplicationSpace.Workspace.Project.TempCostObjects, nonMangledName, existingUNC);

                    //update TempContainers
                    //remove from current container
                    if (existingUNC.Kind == Kind.Input || existingUNC.Kind == Kind.CalibratedInput)
                    {
                        ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.Remove(lowerCaseNonMangledName);
                    }
                    else if (existingUNC.Kind == Kind.Metric)
                    {
                        ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.Remove(lowerCaseNonMangledName);
                    }
                    else
                    {
                        ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.Remove(lowerCaseNonMangledName);
                    }

                    //add to special container
                    if (destUNC.Kind == Kind.Input || destUNC.Kind == Kind.CalibratedInput)
                    {
                        ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.Add(lowerCaseNonMangledName, destUNC.Copy());
                    }
                    else if (destUNC.Kind == Kind.Metric)
                    {
                        ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.Add(lowerCaseNonMangledName, destUNC.Copy());
                    }
                    else
                    {
                        ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.Add(lowerCaseNonMangledName, destUNC.Copy());
                    }

                    existingUNC.Kind = destUNC.Kind;
                }
            }
        }

        /// <summary>
        /// Deletes one property from each cost object, looking in Inputs, Outputs or Attributes
        /// according to the old kind. Inputs and outputs match on Name and are removed by
        /// ShortName; attributes match on their definition's Name found through InternalName and
        /// are removed by InternalName. Only the first match per object is removed, and breaking
        /// right after Remove stops the enumerator from continuing over a changed collection.
        /// </summary>
        void RemoveFromCostObjects(OrderedDictionary costObjects, string nonMangledName, UnitConversion existingUNC)
        {
            IDictionaryEnumerator it = costObjects.GetEnumerator();
            bool isCurrency = ApplicationSpace.Workspace.DataTypes.IsCurrency(existingUNC.ValueTypeShortName);

            while (it.MoveNext())
            {
                CostObject currentObject = (CostObject)it.Value;

                if (existingUNC.Kind == Kind.Input || existingUNC.Kind == Kind.CalibratedInput)
                {
                    IDictionaryEnumerator inputEnumerator = currentObject.Inputs.GetEnumerator();
                    while (inputEnumerator.MoveNext())
                    {
                        CostObjectInput currentInput = (CostObjectInput)inputEnumerator.Value;
                        if (currentInput.Name == nonMangledName)
                        {
                            currentObject.Inputs.Remove(currentInput.ShortName);
                            break;
                        }
                    }
                }
                else if (existingUNC.Kind == Kind.Metric)
                {
                    IDictionaryEnumerator outputEnumerator = currentObject.Outputs.GetEnumerator();
                    while (outputEnumerator.MoveNext())
                    {
                        CostObjectOutput currentOutput = (CostObjectOutput)outputEnumerator.Value;
                        if (currentOutput.Name == nonMangledName)
                        {
                            currentObject.Outputs.Remove(currentOutput.ShortName);
                            break;
                        }
                    }
                }
                else
                {
                    IDictionaryEnumerator attributeEnumerator = currentObject.Attributes.GetEnumerator();
                    while (attributeEnumerator.MoveNext())
                    {
                        CostObjectAttribute currentAttribute = (CostObjectAttribute)attributeEnumerator.Value;
                        if (((AttributeDefinition)ApplicationSpace.Workspace.Project.AttributeDefinitions[currentAttribute.InternalName]).Name == nonMangledName)
                        {
                            currentObject.Attributes.Remove(currentAttribute.InternalName);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Styles a cell by its Locked flag: grey italic when locked, black upright otherwise. For
        /// locked cells the sheet protection is lifted around the font change and then restored to
        /// its previous state.
        /// </summary>
        private void ChangeCellColor(IRange cell)
        {
            if (cell.Locked)
            {
                bool oldProtectContents = cell.Worksheet.ProtectContents;
                // font change apply to cell only 
                // when setting the font color for locked cells, the isLocked flag must be set to false
                if (oldProtectContents == true)
                {
                    cell.Worksheet.ProtectContents = false;
                }
                cell.Font.Color = SpreadsheetGear.Colors.Gray;
                cell.Font.Italic = true;
                cell.Worksheet.ProtectContents = oldProtectContents;
            }
            else
            {
                cell.Font.Color = SpreadsheetGear.Colors.Black;
                cell.Font.Italic = false;
            }
        }

        /// <summary>
        /// Builds the header text that ParseHeader reads back. Example: name Cost, type T, unit U,
        /// kind Input give 'Cost(T;U;Input)'; a currency type adds the country code and base year
        /// after the unit, as 'Cost(T;S,C,Y;Input)' with Y the year number. A null definition
        /// returns the bare name.
        /// </summary>
        string ContructColumnNameWithUNCInfo(string columnName, UnitConversion unc)
        {
            string headerCaption = columnName;
            if (unc == null)
            {
                return headerCaption;
            }
            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(unc.ValueTypeShortName))
            {
                headerCaption = headerCaption + "(" + unc.ValueTypeShortName;
                headerCaption = headerCaption + ";" + unc.Unit + "," + unc.CountryCode + "," + unc.EconomicBaseYear.Year.ToString();
            }
            else
            {
                headerCaption = headerCaption + "(" + unc.ValueTypeShortName + ";" + unc.Unit;
            }
            headerCaption = headerCaption + ";" + unc.Kind.ToString() + ")";
            return headerCaption;
        }

        /// <summary>
        /// Searches only the header row for a cell equal to 'Id'. If none exists it inserts a
        /// column at A, shifting the block right, writes 'Id' as its header and gives every data
        /// row a new Guid string, so each object has an identity for BuildIdToRowIndexDict and
        /// TempNormalizeDict. An empty block is left unchanged.
        /// </summary>
        void CreateIdColumnIfNeeded(IRange range)
        {
            if (range.ColumnCount == 0)
            {
                return;
            }

            IRange id = range[0, 0, 0, range.ColumnCount - 1].Find("Id", null, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, true);
            if (id == null)
            {
                range.Cells["A:A"].Insert();
                range.Cells[0, 0].Value = "Id";
                for (int i = 1; i < range.RowCount; i++)
                {
                    Guid objectId = Guid.NewGuid();
                    range.Cells[i, 0].Value = objectId.ToString();
                }
            }
        }

        /// <summary>
        /// Runs two passes over non-reserved headers. The first registers every name, lower-cased,
        /// in the temp map for its kind with a null definition, so the second pass sees all names
        /// of this import; kinds other than Input, Metric and Attribute are not registered. The
        /// second asks the project for a mangled name given the temp and project maps, records
        /// mangled-to-original in m_mangledNameToOriginalNameDict, and rewrites editable headers as
        /// 'mangled(type;unit;kind)'.
        /// </summary>
        void MangleColumnName(IRange range)
        {
            //mangle column name to distinguish properties with the same non-mangled name but with different defintion rosetta string such as TimeInStage(Intrinsic;Year(); Input)) and TimeInStage(DateTime;;Attribute).
            //save a mangled column name to original column name mapping dictionary
            for (int i = 0; i < range.ColumnCount; i++)
            {
                IRange columnHeader = range.Cells[0, i];
                string header = columnHeader.Text;
                if (header != "Id" &&
                    header != "Name" &&
                    header != "Definition Name" &&
                    header != "Level" &&
                    header != "Worksheet Set" &&
                    header != "RowTempId")
                {
                    string nonMangledName = "";
                    string valueTypeShortName = "";
                    string unit = "";
                    Kind kind = Kind.Attribute;
                    ApplicationSpace.Workspace.ParseHeader(header, ref nonMangledName, ref valueTypeShortName, ref unit, ref kind);
                    string columnName = nonMangledName.ToLower();
                    if (kind == Kind.Input)
                    {
                        if (!ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.ContainsKey(columnName))
                        {
                            ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict.Add(columnName, null);
                        }
                    }
                    else if (kind == Kind.Metric)
                    {
                        if (!ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.ContainsKey(columnName))
                        {
                            ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict.Add(columnName, null);
                        }
                    }
                    else
                    {
                        if (kind == Kind.Attribute)
                        {
                            if (!ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.ContainsKey(columnName))
                            {
                                ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict.Add(columnName, null);
                            }
                        }
                    }
                }
            }

            for (int i = 0; i < range.ColumnCount; i++)
            {
                IRange columnHeader = range.Cells[0, i];
                string header = columnHeader.Text;
                if (header != "Id" &&
                    header != "Name" &&
                    header != "Definition Name" &&
                    header != "Level" &&
                    header != "Worksheet Set" &&
                    header != "RowTempId")
                {
                    string nonMangledName = "";
                    string valueTypeShortName = "";
                    string unit = "";
                    Kind kind = Kind.Attribute;
                    ApplicationSpace.Workspace.ParseHeader(header, ref nonMangledName, ref valueTypeShortName, ref unit, ref kind);
                    string columnName = nonMangledName.ToLower();
                    //mangle the column name to distinguish properties with the same non-mangled name but different defintion rosetta string such as TimeInStage(Intrinsic;Year(); Input)) and TimeInStage(DateTime;;Attribute).

                    string mangledPropertyName = ApplicationSpace.Workspace.Project.GetMangledColumnName(nonMangledName, kind,
                                                                            ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict,
                                                                            ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict,
                                                                            ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict,

                                                                            ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict,
                                                                            ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict,
                                                                            ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict);

                    if (!m_mangledNameToOriginalNameDict.ContainsKey(mangledPropertyName))
                    {
                        m_mangledNameToOriginalNameDict.Add(mangledPropertyName, nonMangledName);
                    }

                    // Headers locked by an earlier step, such as reserved names or columns matched
                    // to the project, keep their text.
                    if (m_costObjectsWS.ProtectContents == false || m_costObjectsWS.ProtectContents == true && columnHeader.Locked == false)
                    {
                        //PropertyName(Type;UnitOfMeasure;Kind)
                        columnHeader.Value = mangledPropertyName + "(" + valueTypeShortName + ";" + unit + ";" + kind.ToString() + ")"; //needed for ValidateColumnHeaders
                    }
                }
            }
        }

        //infer the value type of columns without one from their cell entries, then merge columns of the same property and kind
        bool MassageData(IRange range)
        {
            // Runs only for workbook sources. Steps: lift protection, mangle names, infer missing
            // value types, group columns by property name and kind, merge each group, then delete
            // merged-away columns. A group that cannot be merged returns false with a header row
            // added; any exception is shown in a message box and also returns false, after which
            // ValidateAll locks the whole sheet.
            try
            {
                // With protection off, MangleColumnName and the type inference can rewrite header
                // cells and merging can copy data.
                UnlockCellsInSheet(m_costObjectsWS);
                MangleColumnName(range);

                for (int i = 0; i < range.ColumnCount; i++)
                {
                    IRange columnHeader = range.Cells[0, i];
                    string header = columnHeader.Text;
                    if (!IsReservedColumnName(header))
                    {
                        string propertyName = "";
                        string valueTypeShortName = "";
                        string unit = "";
                        Kind kind = Kind.Undefined;
                        ApplicationSpace.Workspace.ParseHeader(header, ref propertyName, ref valueTypeShortName, ref unit, ref kind);

                        bool isAllCellsSameType = true; //don't deal with empty cell
                        // Only headers with no value type are inferred. Each non-empty entry is
                        // classed as number (numeric or temporal string), date, or text; the first
                        // disagreement stops the scan and leaves the header unchanged. Example:
                        // entries 3, empty, 12 give Number; 3 then 'abc' stops at 'abc'. A column
                        // of only empty cells keeps colType null and is labelled Text.
                        if (valueTypeShortName == "")
                        {
                            Type colType = null;
                            for (int j = 1; j < range.Cells.RowCount; j++)
                            {
                                Type currentType = null;
                                string cellEntry = range.Cells[j, i].Entry;
                                double doubleValue = 0d;
                                DateTime dateValue = DateTime.MinValue;
                                if (cellEntry != "")
                                {
                                    // double.TryParse without a culture uses the current culture,
                                    // so decimal and group separators follow the machine settings.
                                    if (double.TryParse(cellEntry, out doubleValue))
                                    {
                                        currentType = typeof(double);
                                    }
                                    else
                                    {
                                        // Temporal strings are tested before dates so they are
                                        // classed as numbers.
                                        if (GlobalDefinitions.IsTemporalDataString(cellEntry))
                                        {
                                            currentType = typeof(double);
                                        }
                                        else if (DateTime.TryParse(cellEntry, out dateValue))
                                        {
                                            currentType = typeof(DateTime);
                                        }
                                        else
                                        {
                                            currentType = typeof(string);
                                        }
                                    }

                                    if (colType == null)
                                    {
                                        colType = currentType;
                                    }
                                    else if (colType != currentType)
                                    {
                                        isAllCellsSameType = false;
                                        break;
                                    }
                                }
                            }
                            if (isAllCellsSameType)
                            {
                                IRange aCell = range.Cells[0, i];
                                UnitConversion currentUNC = new UnitConversion();

                                if (colType == typeof(DateTime))
                                {
                                    currentUNC.ValueTypeShortName = "Date";
                                }
                                else if (colType == typeof(double))
                                {
                                    currentUNC.ValueTypeShortName = "Number";
                                }
                                else
                                {
                                    currentUNC.ValueTypeShortName = "Text";
                                }
                                currentUNC.Unit = unit;
                                currentUNC.Kind = kind;

                                //build column name with UNC info
                                aCell.Value = ContructColumnNameWithUNCInfo(propertyName, currentUNC);
                            }
                        }
                    }
                }

                //def of key: ColumnAndKindKey, def of value: (columnHeader, ColumnAndUNC)
                Dictionary<GlobalDefinitions.ColumnAndKindKey, Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC>> mergeableColumnPairDict = new Dictionary<GlobalDefinitions.ColumnAndKindKey, Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC>>();

                // Headers are read again because the inference above may have rewritten them.
                // Columns whose lower-cased property name and kind match fall into one group,
                // keyed inside by full header text; currency units are split into symbol, country
                // and base year so each column keeps its own definition for MergeColumns.
                for (int i = 0; i < range.ColumnCount; i++)
                {
                    IRange columnHeader = range.Cells[0, i];
                    string header = columnHeader.Text;

                    if (!IsReservedColumnName(header))
                    {
                        string propertyName = "";
                        string valueTypeShortName = "";
                        string unitStr = "";
                        Kind kind = Kind.Attribute;
                        ApplicationSpace.Workspace.ParseHeader(header, ref propertyName, ref valueTypeShortName, ref unitStr, ref kind);

                        bool isCurrency = ApplicationSpace.Workspace.DataTypes.IsCurrency(valueTypeShortName);
                        GlobalDefinitions.ColumnAndKindKey key = new GlobalDefinitions.ColumnAndKindKey();
                        key.Name = propertyName.ToLower();
                        key.Kind = kind;

                        // Example: 'Cost(T;U1;Input)' in column C and 'cost(T;U2;Input)' in column
                        // F share the key (cost, Input) and form one group; 'Cost(T;U1;Metric)'
                        // forms its own.
                        if (mergeableColumnPairDict.ContainsKey(key))
                        {
                            Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC> valueDict = mergeableColumnPairDict[key];

                            GlobalDefinitions.ExcelColumnAndUNC newValue = new GlobalDefinitions.ExcelColumnAndUNC();
                            UnitConversion currentUNC = new UnitConversion();
                            currentUNC.ValueTypeShortName = valueTypeShortName;
                            currentUNC.Unit = unitStr;
                            currentUNC.Kind = kind;
                            if (isCurrency)
                            {
                                //strip out the country code and economic base year
                                string denominatorUnits = "";
                                string countryCode = "";
                                string countryCodeWithColon = "";
                                string currencySymbol = "";
                                DateTime economicBaseYear = DateTime.MinValue;
                                ApplicationSpace.Workspace.ParseCurrencyUnits(unitStr, ref currencySymbol, ref denominatorUnits, ref countryCodeWithColon, ref economicBaseYear);
                                countryCode = countryCodeWithColon;
                                currentUNC.Unit = currencySymbol;
                                currentUNC.CountryCode = countryCode;
                                currentUNC.EconomicBaseYear = economicBaseYear;
                            }

                            newValue.ColumnIndex = i;
                            newValue.ColumnName = header;
                            newValue.UNC = currentUNC;
                            mergeableColumnPairDict[key].Add(header, newValue);
                        }
                        else
                        {
                            Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC> valueDict = new Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC>();

                            GlobalDefinitions.ExcelColumnAndUNC newValue = new GlobalDefinitions.ExcelColumnAndUNC();
                            UnitConversion currentUNC = new UnitConversion();
                            currentUNC.ValueTypeShortName = valueTypeShortName;
                            currentUNC.Unit = unitStr;
                            currentUNC.Kind = kind;
                            if (isCurrency)
                            {
                                //strip out the country code and economic base year
                                string denominatorUnits = "";
                                string countryCode = "";
                                string countryCodeWithColon = "";
                                string currencySymbol = "";
                                DateTime economicBaseYear = DateTime.MinValue;
                                ApplicationSpace.Workspace.ParseCurrencyUnits(unitStr, ref currencySymbol, ref denominatorUnits, ref countryCodeWithColon, ref economicBaseYear);
                                countryCode = countryCodeWithColon;
                                currentUNC.Unit = currencySymbol;
                                currentUNC.CountryCode = countryCode;
                                currentUNC.EconomicBaseYear = economicBaseYear;
                            }

                            newValue.ColumnIndex = i;
                            newValue.ColumnName = header;
                            newValue.UNC = currentUNC;
                            valueDict.Add(header, newValue);
                            mergeableColumnPairDict.Add(key, valueDict);
                        }
                    }
                }

                //check for mergeable column groups and merge
                foreach (KeyValuePair<GlobalDefinitions.ColumnAndKindKey, Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC>> pair in mergeableColumnPairDict)
                {
                    Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC> columnToUNCDict = pair.Value;
                    // A single column needs no merge; larger groups merge only when no row holds
                    // values in two of their columns.
                    if (columnToUNCDict.Count > 1)
                    {
                        //need to merge
                        if (CanMerge(columnToUNCDict))
                        {
                            MergeColumns(columnToUNCDict);
                        }
                        else
                        {
                            // Stops at the first failing group; earlier groups may already be
                            // merged and scheduled, but nothing has been deleted yet.
                            return false;
                        }
                    }
                }

                // Deletion waits until all merges are done so the stored ColumnIndex values stay
                // right while copying. Each name deletes the first column whose header equals it,
                // shifting later columns left.
                foreach (string columnName in m_columnNameToDeleteList)
                {
                    for (int i = 0; i < m_costObjectsWS.Cells.CurrentRegion.ColumnCount; i++)
                    {
                        if (m_costObjectsWS.Cells[0, i].Value.ToString() == columnName)
                        {
                            m_costObjectsWS.Cells[0, i].EntireColumn.Delete(DeleteShiftDirection.Left);
                            break;
                        }
                    }
                }

                AutoFitColumns();
            }
            catch (System.Exception e)
            {
                ApplicationSpace.EvroRixMessageBox.SetDefaultValues();
                ApplicationSpace.EvroRixMessageBox.Show(e.Message);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Checks that no row has values in two columns of the same group, using one bit per data
        /// row. Example: values at sheet rows 2 and 4 of the first column set bits 1 and 3; a
        /// second column with a value at row 4 finds bit 3 set, adds a header row naming that cell
        /// and the columns visited so far, and returns false.
        /// </summary>
        bool CanMerge(Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC> existingcolumnToUNCDict)
        {
            // Row count without the header, so bit i stands for sheet row i + 1.
            int rowCount = m_costObjectsWS.Cells.CurrentRegion.RowCount - 1;//excluding header
            BitArray bits = new BitArray(rowCount, false);
            List<string> columnNameList = new List<string>();

            foreach (KeyValuePair<string, GlobalDefinitions.ExcelColumnAndUNC> pair in existingcolumnToUNCDict)
            {
                columnNameList.Add(pair.Value.ColumnName);
                int columnIndex = pair.Value.ColumnIndex;
                // Reads rows 1 to rowCount of the column as a two-dimensional array, excluding the
                // header row.
                object[,] rows = (object[,])m_costObjectsWS.Cells[1, columnIndex, rowCount, columnIndex].Value;
                for (int i = 0; i < rows.GetLength(0); i++)
                {
                    if (rows[i, 0] != null)
                    {
                        int sheetRowIndex = i + 1;
                        if (bits[i] == true)
                        {
                            //need to fail the validation
                            string cellCoordinates = m_costObjectsWS.Cells[sheetRowIndex, columnIndex].Address;
                            string strColumnNameList = String.Join(",", columnNameList.ToArray());
                            string detail = "Can't merge columns(" + strColumnNameList + ") with overlapped values";
                            m_headerTable.Rows.Add(cellCoordinates, pair.Key, detail, "Please fix your file first, then reimport it.");
                            // m_isValid is left to the caller: MassageData returns false and
                            // ValidateAll then calls NeedUserManuallyFixFile.
                            this.ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                            return false;
                        }
                        else
                        {
                            bits[i] = true;
                        }
                    }
                }
            }

            return true;
        }

        /// <summary>
        /// The first column enumerated becomes the destination and gets a fresh TempNormalizeDict
        /// entry under the lower-cased property name; the others are scheduled for deletion. Every
        /// column, the destination included, is copied onto the destination with blanks skipped, so
        /// its non-empty cells fill in and CanMerge has already ruled out overwrites. Each non-null
        /// value is queued under its row's Id with a copy of its own column's definition, for
        /// Normalize to convert later.
        /// </summary>
        void MergeColumns(Dictionary<string, GlobalDefinitions.ExcelColumnAndUNC> existingcolumnToUNCDict)
        {
            int dstColumnIndex = -1;

            foreach (KeyValuePair<string, GlobalDefinitions.ExcelColumnAndUNC> pair in existingcolumnToUNCDict)
            {
                string propertyName = "";
                string valueTypeShortName = "";
                string unit = "";
                Kind kind = Kind.Attribute;
                ApplicationSpace.Workspace.ParseHeader(pair.Key, ref propertyName, ref valueTypeShortName, ref unit, ref kind);

                string columnName = propertyName.ToLower();

                int columnIndex = pair.Value.ColumnIndex;
                if (dstColumnIndex == -1)
                {
                    dstColumnIndex = columnIndex;

                    Dictionary<Guid, UnitConversion> valueDict = new Dictionary<Guid, UnitConversion>();
                    // All columns of a group share this key, because groups are formed by the same
                    // lower-cased property name.
                    ApplicationSpace.Workspace.Project.TempNormalizeDict.Add(columnName, valueDict);
                }
                else
                {
                    //scheduled to delete later
                    m_columnNameToDeleteList.Add(pair.Value.ColumnName);
                }


                // The row count does not change during merging, since deletions wait until
                // MassageData has merged every group.
                int rowCount = m_costObjectsWS.Cells.CurrentRegion.RowCount - 1;
                //merge columns
                //copy the whole column
                IRange dstColumn = m_costObjectsWS.Cells[1, dstColumnIndex, rowCount, dstColumnIndex];
                IRange srcColumn = m_costObjectsWS.Cells[1, columnIndex, rowCount, columnIndex];
                object[,] rows = (object[,])srcColumn.Value;

                // For the destination column itself this copies the column onto itself, leaving it
                // as it was.
                srcColumn.Copy(dstColumn, SpreadsheetGear.PasteType.FormatsAndValues, SpreadsheetGear.PasteOperation.None, true, false);

                for (int i = 0; i < rows.GetLength(0); i++)
                {
                    if (rows[i, 0] != null)
                    {
                        UnitConversion newUNC = pair.Value.UNC.Copy();
                        newUNC.Value = rows[i, 0];
                        // Column 0 holds the Id; the Guid constructor throws on any other content.
                        Guid objectId = new Guid(m_costObjectsWS.Cells[i + 1, 0].Value.ToString());
                        ApplicationSpace.Workspace.Project.TempNormalizeDict[columnName].Add(objectId, newUNC);
                    }
                }
            }
        }

        /// <summary>
        /// Maps each Id string to its sheet row index, which lets TempNormalizeDict entries find
        /// their cell. A DataTable source takes the Id position from the table's columns, a
        /// workbook from the header row. No Id column throws, a repeated Id makes Add throw, and a
        /// header-only sheet leaves the map empty. Example: Ids in rows 1 and 2 map to 1 and 2,
        /// since row 0 is the header.
        /// </summary>
        void BuildIdToRowIndexDict()
        {
            int idColumnIndex = -1;

            if (m_importDataTable != null)
            {
                // find the index of column Id
                idColumnIndex = m_importDataTable.Columns.IndexOf("Id");
            }
            else
            {
                IRange id = m_costObjectsWS.Cells.CurrentRegion[0, 0, 0, m_costObjectsWS.Cells.CurrentRegion.ColumnCount - 1].Find("Id", null, FindLookIn.Values, LookAt.Whole, SearchOrder.ByRows, SearchDirection.Next, true);
                if (id != null)
                {
                    idColumnIndex = id.Column;
                }
            }

            if (idColumnIndex < 0)
            {
                throw new System.Exception("Missing Id Column!");
            }

            m_IdToRowIndexDict.Clear();
            IRange currentRegion = m_costObjectsWS.Cells.CurrentRegion;
            if (currentRegion.Rows.RowCount <= 1)
            {
                return;
            }

            for (int i = 1; i < currentRegion.Rows.RowCount; i++)
            {
                string id = currentRegion[i, idColumnIndex].Value.ToString();
                m_IdToRowIndexDict.Add(id, i);
            }
        }

        /// <summary>
        /// Hides the first column headed exactly 'Id'; its cells stay in the sheet and are still
        /// read by position.
        /// </summary>
        void HideIdColumn()
        {
            IRange currentRegion = m_costObjectsWS.Cells.CurrentRegion;
            for (int i = 0; i < currentRegion.Columns.ColumnCount; i++)
            {
                if (currentRegion.Cells[0, i].Value != null && currentRegion.Cells[0, i].Value.ToString() == "Id")
                {
                    currentRegion.Cells[0, i].Columns.Hidden = true;
                    break;
                }
            }
        }

        //trim leading and trailing spaces
        void TrimHeader()
        {
            // An empty block has nothing to trim. Only editable header cells are rewritten,
            // meaning the sheet is unprotected or the cell is unlocked, so locked headers keep
            // their text as it is.
            if (m_costObjectsWS.Cells.CurrentRegion.RowCount == 0)
            {
                return;
            }

            for (int i = 0; i < m_costObjectsWS.Cells.CurrentRegion.ColumnCount; i++)
            {
                if (m_costObjectsWS.ProtectContents == false ||
                    m_costObjectsWS.ProtectContents == true && m_costObjectsWS.Cells[0, i].Locked == false)
                {
                    if (m_costObjectsWS.Cells[0, i].Value != null)
                    {
                        m_costObjectsWS.Cells[0, i].Value = m_costObjectsWS.Cells[0, i].Value.ToString().Trim();
                    }
                }
            }
        }

        /// <summary>
        /// Per-pass reset: presumes validity, empties the four tables and clears the merge list and
        /// the name mapping. The Id map, the skipped names and the edit-start definitions are left
        /// as they are.
        /// </summary>
        void ResetVariablesBeforeValidation()
        {
            m_isValid = true;
            ClearDataTables();
            ValidationAction = GlobalDefinitions.ValidationAction.None;
            m_columnNameToDeleteList.Clear();
            m_mangledNameToOriginalNameDict.Clear();
        }

        /// <summary>
        /// Full reset used when a close does not import; beyond the per-pass reset it clears
        /// skipped names, the dialog result, the Id map and the edit-start definitions.
        /// </summary>
        void ResetAllVariables()
        {
            m_isValid = true;
            ClearDataTables();
            ValidationAction = GlobalDefinitions.ValidationAction.None;
            m_skippedColumnNameList.Clear();
            m_columnNameToDeleteList.Clear();
            m_dr = System.Windows.Forms.DialogResult.None;
            m_IdToRowIndexDict.Clear();
            m_mangledNameToOriginalNameDict.Clear();
            m_propertyNameToUNCDict.Clear();
        }

        /// <summary>
        /// Compares each non-reserved header with the definition recorded when its edit began and
        /// hands kind differences to KindChanged; headers never edited have no record and are
        /// skipped.
        /// </summary>
        void CheckKindChanges(List<IRange> columnHeaderList)
        {
            foreach (IRange aColumnHeader in columnHeaderList)
            {
                string columnHeaderStr = aColumnHeader.Text;

                if (IsReservedColumnName(columnHeaderStr))
                {
                    continue;
                }

                // Parsed with GlobalDefinitions.ParseColumnName, the same parser CellBeginEdit
                // used, so both sides of the comparison are parsed alike.
                GlobalDefinitions.ColumnHeaderParse destinationInfo = GlobalDefinitions.ParseColumnName(columnHeaderStr);
                if (m_propertyNameToUNCDict.ContainsKey(destinationInfo.PropertyName))
                {
                    UnitConversion existingUNC = m_propertyNameToUNCDict[destinationInfo.PropertyName];
                    if (existingUNC.Kind != destinationInfo.UNC.Kind)
                    {
                        KindChanged(aColumnHeader, destinationInfo.PropertyName, existingUNC, destinationInfo.UNC);
                    }
                }
            }
        }

        /// <summary>
        /// For edited headers whose value type changed, applies the new definition without asking
        /// when both old and new types are numeric or Text: temp maps and cost objects are updated,
        /// queued cells lose their unit suffix, and the record is dropped. Other type changes are
        /// left to the later header checks.
        /// </summary>
        void CheckDataTypeChanges(List<IRange> columnHeaderList)
        {
            foreach (IRange aColumnHeader in columnHeaderList)
            {
                string columnHeaderStr = aColumnHeader.Text;

                if (IsReservedColumnName(columnHeaderStr))
                {
                    continue;
                }

                GlobalDefinitions.ColumnHeaderParse destinationInfo = GlobalDefinitions.ParseColumnName(columnHeaderStr);
                if (m_propertyNameToUNCDict.ContainsKey(destinationInfo.PropertyName))
                {
                    UnitConversion existingUNC = m_propertyNameToUNCDict[destinationInfo.PropertyName];
                    if (existingUNC.ValueTypeShortName != destinationInfo.UNC.ValueTypeShortName)
                    {
                        if (ApplicationSpace.Workspace.DataTypes.IsNumericType(existingUNC.ValueTypeShortName) ||
                            existingUNC.ValueTypeShortName == "Text")
                        {
                            if (ApplicationSpace.Workspace.DataTypes.IsNumericType(destinationInfo.UNC.ValueTypeShortName) ||
                                destinationInfo.UNC.ValueTypeShortName == "Text")
                            {
                                //types are compatible, don't need ask user
                                UpdateTempContainersAndModel(destinationInfo.PropertyName, destinationInfo.UNC);
                                // Cells of a column with queued values may carry a bracketed unit
                                // suffix written by UpdateDataGrid; it is stripped once the new
                                // type applies.
                                if (ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(destinationInfo.PropertyName.ToLower()))
                                {
                                    UpdateDataGridColumn(aColumnHeader.Column, destinationInfo.PropertyName);
                                }
                                // Dropping the record means the next edit of this header starts
                                // from the new definition.
                                m_propertyNameToUNCDict.Remove(destinationInfo.PropertyName);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Strips the bracketed unit suffix that UpdateDataGrid appended to each queued cell of the
        /// column. Example: '12 (S,C in Y)' becomes '12'; a value without a bracket, or starting
        /// with '(', is written back unchanged. Protection is lifted per write and always left on
        /// afterwards.
        /// </summary>
        void UpdateDataGridColumn(int columnIndex, string propertyName)
        {
            Dictionary<Guid, UnitConversion> valueDict = ApplicationSpace.Workspace.Project.TempNormalizeDict[propertyName.ToLower()];
            foreach (KeyValuePair<Guid, UnitConversion> pair in valueDict)
            {
                string objectId = pair.Key.ToString();
                UnitConversion userValue = pair.Value;
                //get rowIndex based on objectId
                int rowIndex = m_IdToRowIndexDict[objectId];
                string strValue = m_costObjectsWS.Cells[rowIndex, columnIndex].Value.ToString();
                int bracketIndex = strValue.IndexOf("(");
                if (bracketIndex > 0)
                {
                    strValue = strValue.Substring(0, bracketIndex).Trim();
                }

                if (m_costObjectsWS.ProtectContents == true)
                {
                    m_costObjectsWS.ProtectContents = false;
                }
                m_costObjectsWS.Cells[rowIndex, columnIndex].Value = strValue;
                m_costObjectsWS.ProtectContents = true;
            }
        }

        /// <summary>
        /// One full validation pass under the view lock. After resetting state and trimming
        /// headers, a sheet with data rows goes through definition grouping (duplicates or
        /// malformed headers stop the pass), kind changes, data-type changes, MassageData for
        /// workbook sources, locking and reconciliation with the project; headers are then read
        /// again and checked, and cells are checked only when no action was set. The grid is
        /// rebound at the end and the action becomes OK if nothing failed. firstTime only
        /// suppresses base-year errors.
        /// </summary>
        void ValidateAll(bool firstTime)
        {
            workbookViewDataGrid.GetLock();
            try
            {
                ResetVariablesBeforeValidation();

                TrimHeader();

                // A header-only sheet skips all checks and ends valid with the OK action.
                if (m_costObjectsWS.Cells.CurrentRegion.RowCount > 1)
                {
                    //create a list of IRange of the headers for validation
                    List<IRange> columnHeaderList = new List<IRange>();
                    for (int i = 0; i < m_costObjectsWS.Cells.CurrentRegion.ColumnCount; i++)
                    {
                        IRange aColumn = m_costObjectsWS.Cells[0, i];
                        columnHeaderList.Add(aColumn);
                    }

                    // Returns header addresses grouped by (name, type, unit, kind); a group with
                    // more than one address is a duplicate definition. Example: 'P(T;U;Input)' in
                    // B1 and E1 give one group with both addresses and two error rows.
                    Dictionary<Tuple<string, string, string, Kind>, List<string>> columnDefinitionToAddressListDict = this.ValidateDefinition(columnHeaderList, firstTime);
                    bool existHasDuplicateColumnWithDifferentName = false;
                    foreach (KeyValuePair<Tuple<string, string, string, Kind>, List<string>> pair in columnDefinitionToAddressListDict)
                    {
                        if (pair.Value.Count > 1)
                        {
                            existHasDuplicateColumnWithDifferentName = true;
                            foreach (string address in pair.Value)
                            {
                                m_headerTable.Rows.Add(address, pair.Key.Item1, "Columns with duplicate name exist.", "Please fix your file to have unique column name first, then reimport it.");
                            }
                        }
                    }

                    if (existHasDuplicateColumnWithDifferentName)
                    {
                        ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                        LockWholeSheet(m_costObjectsWS);
                        m_isValid = false;
                        UpdateDataSource();
                        EnableDisableControls();
                        return;
                    }

                    if (m_headerTable.Rows.Count > 0)
                    {
                        ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                        m_isValid = false;
                        UpdateDataSource();
                        EnableDisableControls();
                        return;
                    }

                    CheckKindChanges(columnHeaderList);
                    if (m_headerTable.Rows.Count > 0)
                    {
                        ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                        m_isValid = false;
                        UpdateDataSource();
                        EnableDisableControls();
                        return;
                    }

                    // Applied before MassageData and the project reconciliation, which read the
                    // temp maps it updates.
                    CheckDataTypeChanges(columnHeaderList);

                    // Workbook sources are massaged (typed and merged); DataTable sources skip
                    // this and go straight to locking and reconciliation.
                    if (m_importDataTable == null)
                    {
                        if (MassageData(m_costObjectsWS.Cells.CurrentRegion))
                        {
                            LockCellsInSheet(m_costObjectsWS, true);
                            if (!ChangeColumnUNCSameAsExistingProject(m_costObjectsWS.Cells.CurrentRegion))
                            {
                                NeedUserManuallyFixFile();
                                return;
                            }
                        }
                        else
                        {
                            NeedUserManuallyFixFile();
                            return;
                        }
                    }
                    else
                    {
                        LockCellsInSheet(m_costObjectsWS, true);
                        if (!ChangeColumnUNCSameAsExistingProject(m_costObjectsWS.Cells.CurrentRegion))
                        {
                            NeedUserManuallyFixFile();
                            return;
                        }
                    }

                    //MassageData may change column header, so recollect the columns
                    columnHeaderList.Clear();
                    for (int i = 0; i < m_costObjectsWS.Cells.CurrentRegion.ColumnCount; i++)
                    {
                        IRange aColumn = m_costObjectsWS.Cells[0, i];
                        columnHeaderList.Add(aColumn);
                    }

                    Dictionary<IRange, GlobalDefinitions.SpreadSheetGearCellInfo> columnHeaderCellInfoDict = ValidateColumnHeaders(columnHeaderList);

                    // Cell checks wait until the headers are valid and no normalization is
                    // pending, because cell types come from the header definitions.
                    if (ValidationAction == GlobalDefinitions.ValidationAction.None)
                    {
                        ValidateCells(m_costObjectsWS.Cells.CurrentRegion, columnHeaderCellInfoDict);
                    }
                }

                // Runs even when no checks were made, so the grid is cleared or rebound to the
                // current table.
                UpdateDataSource();

                if (m_isValid)
                {
                    ValidationAction = GlobalDefinitions.ValidationAction.OK;
                }

                EnableDisableControls();
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
        }

        /// <summary>
        /// Used when the problem can only be corrected in the source: every used cell, headers
        /// included, is locked, so no edit can start another validation.
        /// </summary>
        private void NeedUserManuallyFixFile()
        {
            LockWholeSheet(m_costObjectsWS);
            m_isValid = false;
            UpdateDataSource();
            EnableDisableControls();
        }

        /// <summary>
        /// Locks and greys every cell of the used range by walking indexes from A1, then protects
        /// the sheet. Protection is turned off first so ChangeCellColor does not toggle it for each
        /// cell.
        /// </summary>
        private void LockWholeSheet(IWorksheet worksheet)
        {
            worksheet.ProtectContents = false;
            for (int i = 0; i < worksheet.UsedRange.RowCount; i++)
            {
                for (int j = 0; j < worksheet.UsedRange.ColumnCount; j++)
                {
                    worksheet.Cells[i, j].Locked = true;
                    ChangeCellColor(worksheet.Cells[i, j]);
                }
            }
            worksheet.ProtectContents = true;
        }

        /// <summary>
        /// Renames each column to the property name ParseHeader extracts, dropping the
        /// '(type;unit;kind)' part before the table is handed to the workspace data set.
        /// </summary>
        void RemoveUNCInfo(DataTable costObjectsTable)
        {
            if (costObjectsTable == null)
            {
                return;
            }

            foreach (DataColumn aColumn in costObjectsTable.Columns)
            {
                string nonMangledName = "";
                string valueTypeShortName = "";
                string unit = "";
                Kind kind = Kind.Attribute;
                ApplicationSpace.Workspace.ParseHeader(aColumn.ColumnName, ref nonMangledName, ref valueTypeShortName, ref unit, ref kind);
                aColumn.ColumnName = nonMangledName;
            }
        }

        /// <summary>
        /// Shows the issue table of the current action; None, OK and any other value bind nothing.
        /// For Normalize it also adds the button column, rewrites queued cells with their units and
        /// selects the first column to normalize; that table is never empty then, because Normalize
        /// is set only right after a row is added to it.
        /// </summary>
        private void UpdateDataSource()
        {
            switch (m_validationAction)
            {
                case GlobalDefinitions.ValidationAction.FixHeaders:
                    AddOrRemoveNormalizeUnitsColumn(false);
                    kryptonDataGridViewValidation.DataSource = m_headerTable;
                    break;
                case GlobalDefinitions.ValidationAction.FixData:
                    AddOrRemoveNormalizeUnitsColumn(false);
                    kryptonDataGridViewValidation.DataSource = m_dataTable;
                    break;
                case GlobalDefinitions.ValidationAction.Normalize:
                    AddOrRemoveNormalizeUnitsColumn(true);
                    kryptonDataGridViewValidation.DataSource = m_normalizationTable;
                    UpdateDataGrid();
                    JumpToColumn(m_normalizationTable.Rows[0]["Coordinates"].ToString());
                    break;
                default:
                    AddOrRemoveNormalizeUnitsColumn(false);
                    kryptonDataGridViewValidation.DataSource = null;
                    break;
            }
            // Rebinding can select a first cell; clearing keeps the grid without a selection.
            kryptonDataGridViewValidation.ClearSelection();
        }

        //render only once
        private void AddOrRemoveNormalizeUnitsColumn(bool isAdd)
        {
            // Adds the 'Normalize' button column, shown first, only when it is absent, and removes
            // it for every other action so it does not remain over the header or data table.
            if (isAdd)
            {
                if (!this.kryptonDataGridViewValidation.Columns.Contains("Normalize Units"))
                {
                    // Create Button column
                    DataGridViewButtonColumn normalizeColumn = new DataGridViewButtonColumn();
                    normalizeColumn.UseColumnTextForButtonValue = true;
                    normalizeColumn.Text = "Normalize";
                    normalizeColumn.Name = "Normalize Units";
                    this.kryptonDataGridViewValidation.Columns.Add(normalizeColumn);
                    this.kryptonDataGridViewValidation.Columns["Normalize Units"].DisplayIndex = 0;
                }
            }
            else
            {
                if (this.kryptonDataGridViewValidation.Columns.Contains("Normalize Units"))
                {
                    this.kryptonDataGridViewValidation.Columns.Remove("Normalize Units");
                }
            }
        }

        /// <summary>
        /// Shows the units each queued value was entered in. For each column in the normalization
        /// table, each queued object's cell gets its value followed by its own units in brackets
        /// when NeedUpdateValueWithUnits returns true for the header's type and unit; otherwise the
        /// raw queued value is written. Example: value 5 queued with symbol S, country C and year Y
        /// becomes '5 (S,C in Y)'. Data rows are relocked afterwards; headers are untouched.
        /// </summary>
        private void UpdateDataGrid()
        {
            // Protection must be off so the LockCellsInSheet call at the end actually runs; it
            // returns at once on a protected sheet.
            UnlockCellsInSheet(m_costObjectsWS);

            //update cost objects worksheet and cells
            foreach (DataRow aRow in m_normalizationTable.Rows)
            {
                string coordinates = aRow["Coordinates"].ToString();

                IRange cells = m_costObjectsWS.Cells[coordinates];
                string header = cells.Text;
                int columnIndex = cells.Column;

                string propertyName = "";
                string valueTypeShortName = "";
                string unit = "";
                Kind kind = Kind.Attribute;
                ApplicationSpace.Workspace.ParseHeader(header, ref propertyName, ref valueTypeShortName, ref unit, ref kind);

                if (ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(propertyName.ToLower()))
                {
                    foreach (KeyValuePair<Guid, UnitConversion> pair in ApplicationSpace.Workspace.Project.TempNormalizeDict[propertyName.ToLower()])
                    {
                        string objectId = pair.Key.ToString();
                        UnitConversion userValue = pair.Value;
                        //get rowIndex based on objectId
                        int rowIndex = m_IdToRowIndexDict[objectId];

                        if (ApplicationSpace.Workspace.NeedUpdateValueWithUnits(valueTypeShortName, unit, userValue) == true)
                        {
                            string units = userValue.Unit;
                            //update user unit
                            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(userValue.ValueTypeShortName))
                            {
                                units = units + "," + userValue.CountryCode;
                                // A base year of MinValue means none was given, so only the
                                // country is shown.
                                if (userValue.EconomicBaseYear != DateTime.MinValue)
                                {
                                    units = units + " in " + userValue.EconomicBaseYear.Year.ToString();
                                }
                            }

                            string value = m_costObjectsWS.Cells[rowIndex, columnIndex].Value.ToString();
                            // Any earlier suffix is stripped first, so repeated renders do not
                            // stack brackets.
                            int bracketIndex = value.IndexOf("(");
                            if (bracketIndex > 0)
                            {
                                value = value.Substring(0, bracketIndex).Trim();
                            }
                            string append = "";
                            if (units != "")
                            {
                                append = " (" + units + ")";
                            }

                            m_costObjectsWS.Cells[rowIndex, columnIndex].Value = value + append;
                        }
                        else
                        {
                            m_costObjectsWS.Cells[rowIndex, columnIndex].Value = pair.Value.Value.ToString();
                        }
                    }
                }
            }
            LockCellsInSheet(m_costObjectsWS, false);
        }

        /// <summary>
        /// Derives the property group from the intrinsic type of the header's value type: string
        /// types go to 'Priority' when the name is in PriorityNameList and to 'Characteristics'
        /// otherwise, dates to 'Date', and all others to 'Performance'. An unknown value type gives
        /// an empty name.
        /// </summary>
        string GenerateGroupName(GlobalDefinitions.SpreadSheetGearCellInfo cellInfo)
        {
            string groupName = "";
            if (!ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict.ContainsKey(cellInfo.UNC.ValueTypeShortName))
            {
                return groupName;
            }
            int valueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict[cellInfo.UNC.ValueTypeShortName];
            GlobalDefinitions.IntrinsicTypeEnum intrinsicType = ApplicationSpace.Workspace.DataTypes.ValueTypeToIntrinsicTypeDict[valueType];
            if (intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.String)
            {
                if (GlobalDefinitions.PriorityNameList.Contains(cellInfo.PropertyName))
                {
                    groupName = "Priority";
                }
                else
                {
                    groupName = "Characteristics";
                }
            }
            else if (intrinsicType == GlobalDefinitions.IntrinsicTypeEnum.Date)
            {
                groupName = "Date";
            }
            else
            {
                groupName = "Performance";
            }

            return groupName;
        }

        /// <summary>
        /// Reads the header row of m_costObjectsWS and returns, for each trimmed header text seen
        /// again, the address of its first occurrence. Example: 'A' in A1 and D1 gives {A: $A$1}.
        /// </summary>
        Dictionary<string, string> GetDuplicatedColumnNameDict(IRange range)
        {
            Dictionary<string, string> duplicatedNameDict = new Dictionary<string, string>();
            Dictionary<string, string> encounteredNameDict = new Dictionary<string, string>();
            for (int i = 0; i < m_costObjectsWS.Cells.CurrentRegion.ColumnCount; i++)
            {
                IRange columnHeaderCell = m_costObjectsWS.Cells[0, i];
                string columnName = columnHeaderCell.Text.Trim();
                if (encounteredNameDict.ContainsKey(columnName) && !duplicatedNameDict.ContainsKey(columnName))
                {
                    duplicatedNameDict.Add(columnName, encounteredNameDict[columnName]);
                }
                else
                {
                    encounteredNameDict.Add(columnName, columnHeaderCell.Address);
                }
            }
            return duplicatedNameDict;
        }

        /// <summary>
        /// Parses and checks every header, adds one m_propertyTable row per property, and routes
        /// problems: general errors and unsupported definitions go to the header table with
        /// FixHeaders, unit-conversion cases go to the normalization table and set Normalize only
        /// while the action is None, and a later header error still switches to FixHeaders.
        /// Reserved columns yield null and add nothing. Missing required columns are inserted at
        /// the top. The returned map gives ValidateCells each column's parsed definition.
        /// </summary>
        Dictionary<IRange, GlobalDefinitions.SpreadSheetGearCellInfo> ValidateColumnHeaders(List<IRange> columnHeaderList)
        {
            Dictionary<IRange, GlobalDefinitions.SpreadSheetGearCellInfo> columnHeaderCellInfoDict = new Dictionary<IRange, GlobalDefinitions.SpreadSheetGearCellInfo>();

            m_skippedColumnNameList.Clear();
            List<string> keyList = new List<string>(m_requiredColumnsDict.Keys);
            foreach (string key in keyList)
            {
                m_requiredColumnsDict[key] = false;
            }

            foreach (IRange aColumnHeader in columnHeaderList)
            {
                GlobalDefinitions.SpreadSheetGearCellInfo cellInfo = ValidateColumnHeader(aColumnHeader);
                columnHeaderCellInfoDict.Add(aColumnHeader, cellInfo);

                if (cellInfo != null)
                {
                    string groupName = GenerateGroupName(cellInfo);
                    int groupNumber = 0;
                    // Only 'Priority' gets group number 0; every other group, the empty name
                    // included, gets 1.
                    if (groupName != "Priority")
                    {
                        groupNumber = 1;
                    }

                    string inputNameReference = "";
                    string outputNameReference = "";
                    m_propertyTable.Rows.Add(cellInfo.PropertyName, groupName, groupNumber, inputNameReference, outputNameReference, cellInfo.UNC.ValueTypeShortName, cellInfo.UNC.Unit);

                    if (cellInfo.ErrorCode != GlobalDefinitions.ValidationErrorCode.Undefined)
                    {
                        m_headerTable.Rows.Add(aColumnHeader.Address, aColumnHeader.Text, cellInfo.ErrorMessage, cellInfo.SuggestedFix, cellInfo);
                        ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                        m_isValid = false;
                    }
                    else if (cellInfo.UNC.ErrorCode != GlobalDefinitions.DataTypeValidationErrorCode.Undefined)
                    {
                        if (cellInfo.UNC.ErrorCode == GlobalDefinitions.DataTypeValidationErrorCode.UnitNeedConversion)
                        {
                            m_normalizationTable.Rows.Add(aColumnHeader.Address, aColumnHeader.Text, cellInfo.UNC.ErrorMessage, cellInfo.SuggestedFix, cellInfo);
                            if (ValidationAction == GlobalDefinitions.ValidationAction.None)
                            {
                                ValidationAction = GlobalDefinitions.ValidationAction.Normalize;
                            }
                        }
                        else
                        {
                            m_headerTable.Rows.Add(aColumnHeader.Address, aColumnHeader.Text, cellInfo.UNC.ErrorMessage, cellInfo.SuggestedFix, cellInfo);
                            ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                        }
                        m_isValid = false;
                    }
                }
            }

            //check if all required columns are there
            foreach (KeyValuePair<string, bool> pair in m_requiredColumnsDict)
            {
                string missingColumnName = pair.Key;
                if (!pair.Value)
                {
                    string errorMessage = "Missing Required Column";
                    string suggestedFix = "Add a " + missingColumnName + " Column";
                    DataRow missingRow = m_headerTable.NewRow();
                    missingRow["Coordinates"] = "";
                    missingRow["Value"] = "";
                    missingRow["Error Detail"] = errorMessage;
                    missingRow["Suggested Fix"] = suggestedFix;
                    missingRow["CellInfo"] = null;
                    // Inserted at position 0 so missing columns are listed above the per-header
                    // rows.
                    m_headerTable.Rows.InsertAt(missingRow, 0);
                    ValidationAction = GlobalDefinitions.ValidationAction.FixHeaders;
                    m_isValid = false;
                }
            }

            return columnHeaderCellInfoDict;
        }

        /// <summary>
        /// Returns null for the first occurrence of each reserved name, recording it in
        /// m_skippedColumnNameList and, for Name, marking the required column as found; a repeated
        /// reserved name is parsed like any property. Other headers are split into name, type, unit
        /// and kind, and ValidateCellInfo sets the error code and suggested fix.
        /// </summary>
        GlobalDefinitions.SpreadSheetGearCellInfo ValidateColumnHeader(IRange columnHeader)
        {
            GlobalDefinitions.SpreadSheetGearCellInfo cellInfo = null;
            string columnName = columnHeader.Text.Trim();
            if (columnName == "Id" && !m_skippedColumnNameList.Contains(columnName))
            {
                m_skippedColumnNameList.Add(columnName);
                return cellInfo;
            }

            if (columnName == "Name" && !m_skippedColumnNameList.Contains(columnName))
            {
                m_skippedColumnNameList.Add(columnName);
                m_requiredColumnsDict["Name"] = true;
                return cellInfo;
            }

            if (columnName == "Definition Name" && !m_skippedColumnNameList.Contains(columnName))
            {
                m_skippedColumnNameList.Add(columnName);
                return cellInfo;
            }

            if (columnName == "Level" && !m_skippedColumnNameList.Contains(columnName))
            {
                m_skippedColumnNameList.Add(columnName);
                return cellInfo;
            }

            if (columnName == "Worksheet Set" && !m_skippedColumnNameList.Contains(columnName))
            {
                m_skippedColumnNameList.Add(columnName);
                return cellInfo;
            }

            if (columnName == "RowTempId" && !m_skippedColumnNameList.Contains(columnName))
            {
                m_skippedColumnNameList.Add(columnName);
                return cellInfo;
            }

            cellInfo = new GlobalDefinitions.SpreadSheetGearCellInfo();
            string nonMangledName = "";
            string valueTypeShortName = "";
            string unit = "";
            Kind kind = Kind.Undefined;
            ApplicationSpace.Workspace.ParseHeader(columnName, ref nonMangledName, ref valueTypeShortName, ref unit, ref kind);
            cellInfo.PropertyName = nonMangledName;
            cellInfo.UNC.ValueTypeShortName = valueTypeShortName;
            cellInfo.UNC.Unit = unit;
            cellInfo.UNC.Kind = kind;
            ValidateCellInfo(nonMangledName, cellInfo);

            return cellInfo;
        }

        /// <summary>
        /// Checks every data cell of each non-skipped column against its header definition.
        /// Reserved columns are ignored unless required, like Name, and then only blanks are
        /// reported. Cells failing because their header is invalid make the result invalid without
        /// adding a row; other failures go to the data table and set FixData unless FixHeaders is
        /// already set.
        /// </summary>
        void ValidateCells(IRange cells, Dictionary<IRange, GlobalDefinitions.SpreadSheetGearCellInfo> columnHeaderCellInfoDict)
        {
            if (cells == null || cells.RowCount < 2) //exclude the case (rowCount == 1), which is only a header with 0 element
            {
                return;
            }

            //validate all columns except skipped ones
            for (int i = 0; i < cells.ColumnCount; i++)
            {
                IRange aColumn = m_costObjectsWS.Cells[0, i];
                string columnName = aColumn.Text.Trim();
                if (m_skippedColumnNameList.Contains(columnName) && !m_requiredColumnsDict.ContainsKey(columnName))
                {
                    continue; // excluding skipped columns like Id, Name(optional), Definition Name, Level
                }

                // The key is a range newly obtained for the header cell, so this lookup depends on
                // IRange equality treating ranges over the same cell as equal.
                if (!columnHeaderCellInfoDict.ContainsKey(aColumn))
                {
                    throw new System.Exception("Cell info not found: " + aColumn.Text);
                }
                GlobalDefinitions.SpreadSheetGearCellInfo columnHeaderCellInfo = columnHeaderCellInfoDict[aColumn];
                for (int j = 1; j < cells.RowCount; j++)
                {
                    IRange cell = cells[j, i];

                    GlobalDefinitions.SpreadSheetGearCellInfo cellInfo = ValidateCell(cell, aColumn, columnHeaderCellInfo);
                    if (cellInfo.UNC.ErrorCode != GlobalDefinitions.DataTypeValidationErrorCode.Undefined)
                    {
                        // FixColumnHeaderFirst is the one type error that adds no row, since the
                        // header problem is already listed.
                        if (cellInfo.UNC.ErrorCode != GlobalDefinitions.DataTypeValidationErrorCode.FixColumnHeaderFirst)
                        {
                            m_dataTable.Rows.Add(cell.Address, cell.Text, cellInfo.UNC.ErrorMessage, 
                                cellInfo.SuggestedFix, cellInfo);
                            if (ValidationAction != GlobalDefinitions.ValidationAction.FixHeaders)
                            {
                                ValidationAction = GlobalDefinitions.ValidationAction.FixData;
                            }
                        }
                        m_isValid = false;
                    }
                    if (cellInfo.ErrorCode != GlobalDefinitions.ValidationErrorCode.Undefined)
                    {
                        m_dataTable.Rows.Add(cell.Address, cell.Text, cellInfo.ErrorMessage, cellInfo.SuggestedFix, cellInfo);
                        if (ValidationAction != GlobalDefinitions.ValidationAction.FixHeaders)
                        {
                            ValidationAction = GlobalDefinitions.ValidationAction.FixData;
                        }
                        m_isValid = false;
                    }
                }
            }
        }

        /// <summary>
        /// Builds a fresh cell info per cell. Required columns report blank cells; first reserved
        /// columns stop there. Other blanks pass. If the header's definition has an error the cell
        /// gets FixColumnHeaderFirst; otherwise the value is checked against the type's .NET type:
        /// dates through Convert.ChangeType on the entered text, doubles through TryParse or a
        /// temporal string, everything else through Convert.ChangeType on the value, with
        /// exceptions turned into ValueNotMatchTypeDefinition. Example: 'abc' in a Number column
        /// fails, '12' passes.
        /// </summary>
        GlobalDefinitions.SpreadSheetGearCellInfo ValidateCell(IRange cell, IRange columnHeader, GlobalDefinitions.SpreadSheetGearCellInfo columnHeaderCellInfo)
        {
            GlobalDefinitions.SpreadSheetGearCellInfo cellInfo = new GlobalDefinitions.SpreadSheetGearCellInfo();
            if (m_requiredColumnsDict.ContainsKey(columnHeader.Text.Trim()))
            {
                if (cell == null || cell.Value == null || cell.Value.ToString().Trim().Length == 0)
                {
                    cellInfo.ErrorCode = GlobalDefinitions.ValidationErrorCode.MissingRequiredValue;
                    cellInfo.GenerateSuggestedFix();
                    return cellInfo;
                }

                if (m_skippedColumnNameList.Contains(columnHeader.Text.Trim()))
                {
                    return cellInfo; // excluding skipped columns like Id, Name(optional), Definition Name, Level, ... etc.
                }
            }

            if (cell == null || cell.Value == null || cell.Value.ToString().Trim().Length == 0)
            {
                // don't stop, blank cell validation only needs to be done one time for a column and it is already done.
                return cellInfo;
            }

            if (columnHeaderCellInfo == null)
            {
                throw new System.Exception("Column Header is null!");
            }
            if (columnHeaderCellInfo.UNC.ErrorCode != GlobalDefinitions.DataTypeValidationErrorCode.Undefined)
            {
                //if column type is invalid, don't validate any cell. The column header and data need to be validated together.
                //if the column header is valid but cell is invalid, need to reselect cell type
                cellInfo.UNC.ErrorCode = GlobalDefinitions.DataTypeValidationErrorCode.FixColumnHeaderFirst;
            }
            else
            {
                int valueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict[columnHeaderCellInfo.UNC.ValueTypeShortName];
                System.Type dataType = ApplicationSpace.Workspace.DataTypes.ValueTypeToDataTypeDict[valueType];

                try
                {
                    cellInfo.UNC.ValueTypeShortName = columnHeaderCellInfo.UNC.ValueTypeShortName;
                    cellInfo.UNC.Unit = columnHeaderCellInfo.UNC.Unit;

                    // Date columns are checked on the entry text as typed, not on the stored
                    // value.
                    if (dataType == typeof(DateTime))
                    {
                        cellInfo.UNC.Value = cell.Entry;
                        Convert.ChangeType(cell.Entry, dataType);
                    }
                    else if (dataType == typeof(double))
                    {
                        cellInfo.UNC.Value = cell.Value;
                        double actualValue = 0.0;
                        if (!double.TryParse(cell.Value.ToString(), out actualValue) && !GlobalDefinitions.IsTemporalDataString(cell.Value.ToString()))
                        {
                            cellInfo.UNC.ErrorCode = GlobalDefinitions.DataTypeValidationErrorCode.ValueNotMatchTypeDefinition;
                        }
                    }
                    else
                    {
                        cellInfo.UNC.Value = cell.Value;
                        Convert.ChangeType(cell.Value, dataType);
                    }
                }
                catch
                {
                    cellInfo.UNC.ErrorCode = GlobalDefinitions.DataTypeValidationErrorCode.ValueNotMatchTypeDefinition;
                }
            }
            cellInfo.GenerateSuggestedFix();

            return cellInfo;
        }

        /// <summary>
        /// Picks the header error in order: empty name, then a supported type delegated to
        /// ValidateUnitConversion for the unit checks, then an empty type (a new property needs
        /// one), otherwise an unknown type.
        /// </summary>
        void ValidateCellInfo(string propertyName, GlobalDefinitions.SpreadSheetGearCellInfo cellInfo)
        {
            if (propertyName.Length == 0)
            {
                cellInfo.UNC.ErrorCode = GlobalDefinitions.DataTypeValidationErrorCode.MissingPropertyNameOrParenthese;
            }
            else if (ApplicationSpace.Workspace.DataTypes.IsSupportedValueType(cellInfo.UNC.ValueTypeShortName))
            {
                cellInfo.UNC.ErrorCode = ApplicationSpace.Workspace.DataUnitConversions.ValidateUnitConversion(propertyName, cellInfo.UNC);
            }
            else if (string.IsNullOrEmpty(cellInfo.UNC.ValueTypeShortName))
            {
                cellInfo.UNC.ErrorCode = GlobalDefinitions.DataTypeValidationErrorCode.NewPropertyMissingValueType;
            }
            else
            {
                cellInfo.UNC.ErrorCode = GlobalDefinitions.DataTypeValidationErrorCode.InvalidValueType;
            }
            cellInfo.GenerateSuggestedFix();
        }

        /// <summary>
        /// Locked cells return false so the edit is cancelled. For editable cells the header's
        /// parsed definition is recorded the first time its property name is edited, giving
        /// CheckKindChanges and CheckDataTypeChanges the state before editing; later edits of the
        /// same name keep that first record.
        /// </summary>
        public bool CellBeginEdit(IRange cell)
        {
            if (cell.Locked)
            {
                //spreadsheetGear does not locked the whole column if the first row is locked. So, we do workaround 
                return false;
            }

            GlobalDefinitions.ColumnHeaderParse ci = GlobalDefinitions.ParseColumnName(cell.Text);
            if (!m_propertyNameToUNCDict.ContainsKey(ci.PropertyName))
            {
                m_propertyNameToUNCDict.Add(ci.PropertyName, ci.UNC);
            }
            return true;
        }

        /// <summary>
        /// Cancels the view's edit when CellBeginEdit refuses the active cell.
        /// </summary>
        private void workbookViewDataGrid_CellBeginEdit(object sender, CellBeginEditEventArgs e)
        {
            IRange range = ((WorkbookView)sender).ActiveCell;
            if (!CellBeginEdit(range))
            {
                e.Cancel = true;
            }
        }

        private void workbookViewDataGrid_CellEndEdit(object sender, CellEndEditEventArgs e)
        {
            // Kept so CorrectDefinition can set e.Entry to the corrected header text.
            m_e = e;
            this.CellValueChanged(e.ActiveCell, e.Entry);
        }

        /// <summary>
        /// Writes the entry, trims headers, resets pass state, corrects the unit part of the edited
        /// header against its country or type, and revalidates with base-year errors reported.
        /// Being public, the same sequence can be driven without the view.
        /// </summary>
        public void CellValueChanged(IRange cell, string entry)
        {
            cell.Value = entry;
            TrimHeader();
            ResetVariablesBeforeValidation();
            CorrectDefinition(cell);
            ValidateAll(false);
        }

        //group the header addresses by column definition and report invalid definitions
        private Dictionary<Tuple<string, string, string, Kind>, List<string>> ValidateDefinition(List<IRange> columnHeaderList, bool firstTime)
        {
            // Headers with no type and no unit whose kind is Attribute or Undefined are held back
            // and later added to every group whose name matches case-insensitively, so a bare
            // 'Country' next to 'Country(T;U;Attribute)' counts as a duplicate. Malformed headers
            // are reported and left out of grouping; invalid type, kind, country or unsupported
            // units are reported but still grouped.
            Dictionary<Tuple<string, string, string, Kind>, List<string>> columnDefinitionToAddressListDict = new Dictionary<Tuple<string, string, string, Kind>, List<string>>();

            List<IRange> attributeCellAddressList = new List<IRange>();
            foreach (IRange aColumnHeader in columnHeaderList)
            {
                GlobalDefinitions.SpreadSheetGearCellInfo cellInfo = ValidateColumnHeader(aColumnHeader);
                if (cellInfo != null)
                {
                    //skip invalid definition, if it is invalid, no need to validate the definition
                    if (cellInfo.UNC.ErrorCode == GlobalDefinitions.DataTypeValidationErrorCode.MissingPropertyNameOrParenthese)
                    {
                        m_headerTable.Rows.Add(aColumnHeader.Address, aColumnHeader.Text, cellInfo.UNC.ErrorMessage, cellInfo.SuggestedFix);
                        continue;
                    }
                    else
                    {
                        if (cellInfo.UNC.ValueTypeShortName == "" && cellInfo.UNC.Unit == "")
                        {
                            if (cellInfo.UNC.Kind == Kind.Attribute || cellInfo.UNC.Kind == Kind.Undefined)
                            {
                                attributeCellAddressList.Add(aColumnHeader);
                                continue;
                            }
                        }

                        Tuple<string, string, string, Kind> defAndUnit = Tuple.Create(cellInfo.PropertyName, cellInfo.UNC.ValueTypeShortName, cellInfo.UNC.Unit, cellInfo.UNC.Kind);

                        if (!columnDefinitionToAddressListDict.ContainsKey(defAndUnit))
                        {
                            List<string> columnNameList = new List<string>();

                            columnDefinitionToAddressListDict.Add(defAndUnit, columnNameList);
                        }

                        columnDefinitionToAddressListDict[defAndUnit].Add(aColumnHeader.Address);

                        if (cellInfo.UNC.ErrorCode == GlobalDefinitions.DataTypeValidationErrorCode.InvalidValueType ||
                            cellInfo.UNC.ErrorCode == GlobalDefinitions.DataTypeValidationErrorCode.InvalidKind ||
                            cellInfo.UNC.ErrorCode == GlobalDefinitions.DataTypeValidationErrorCode.InvalidCountry ||
                            cellInfo.UNC.ErrorCode == GlobalDefinitions.DataTypeValidationErrorCode.UnitNotSupport)
                        {
                            m_headerTable.Rows.Add(aColumnHeader.Address, aColumnHeader.Text, cellInfo.UNC.ErrorMessage, cellInfo.SuggestedFix);
                        }
                        else if (cellInfo.UNC.ErrorCode == GlobalDefinitions.DataTypeValidationErrorCode.InvalidEBY && firstTime == false)
                        {
                            //don't need to pop up EBY error during first time validation
                            m_headerTable.Rows.Add(aColumnHeader.Address, aColumnHeader.Text, cellInfo.UNC.ErrorMessage, cellInfo.SuggestedFix);
                        }
                    }
                }
            }

            //attribute column like 'Country' or 'Supplier' needs to be in definition group with other columns with the same column name
            foreach (IRange attributeCell in attributeCellAddressList)
            {
                GlobalDefinitions.SpreadSheetGearCellInfo attributeCellInfo = ValidateColumnHeader(attributeCell);

                foreach (Tuple<string, string, string, Kind> columnDefinition in columnDefinitionToAddressListDict.Keys)
                {
                    if (string.Compare(columnDefinition.Item1, attributeCellInfo.PropertyName, true) == 0)
                    {
                        columnDefinitionToAddressListDict[columnDefinition].Add(attributeCell.Address);
                    }
                }
            }

            return columnDefinitionToAddressListDict;
        }

        //correct the unit part of the definition
        void CorrectDefinition(IRange cell)
        {
            // For currency headers, compares the written currency symbol (its numerator for rate
            // types) with the symbol of the country in the unit and, when they differ, replaces
            // the symbol in the header with the country's symbol over the original denominator; an
            // unknown country leaves the header alone. For non-currency types that have no
            // supported units, any unit text is removed. Each rewrite also updates the stored
            // end-edit arguments.
            string nonMangledName = "";
            string valueTypeShortName = "";
            string unit = "";
            Kind kind = Kind.Undefined;
            string columnName = cell.Text;

            ApplicationSpace.Workspace.ParseHeader(columnName, ref nonMangledName, ref valueTypeShortName, ref unit, ref kind);

            Country country = null;
            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueTypeShortName))
            {
                string denominatorUnits = "";
                string countryCode = "";
                string countryCodeWithColon = "";
                string currencySymbol = "";
                DateTime economicBaseYear = DateTime.MinValue;
                ApplicationSpace.Workspace.ParseCurrencyUnits(unit, ref currencySymbol, ref denominatorUnits, ref countryCodeWithColon, ref economicBaseYear);
                countryCode = countryCodeWithColon;

                country = ApplicationSpace.Workspace.Countries.GetCountry(countryCode);

                if (country == null)
                {
                    return;
                }

                string currencyUnit = country.CurrencySymbol;
                string newDenominatorUnits = currencySymbol;
                if (ApplicationSpace.Workspace.DataTypes.IsRate(valueTypeShortName))
                {
                    newDenominatorUnits = GlobalDefinitions.GetNumerator(newDenominatorUnits);
                }
                if (newDenominatorUnits != currencyUnit)
                {
                    string denominator = GlobalDefinitions.GetDenominator(currencySymbol);
                    string newUnit = currencyUnit + "/" + denominator;
                    cell.Value= cell.Text.Replace(currencySymbol, newUnit);
                    if (m_e != null)
                    {
                        m_e.Entry = cell.Text;
                    }
                }
            }
            else
            {
                if (ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict.ContainsKey(valueTypeShortName))
                {
                    int valueType = ApplicationSpace.Workspace.DataTypes.ShortNameToValueTypeDict[valueTypeShortName];
                    List<string> supportedUnits = ApplicationSpace.Workspace.DataUnitConversions.GetSupportedUnitList(valueType, null);

                    // no supported units for this value type: remove the unit
                    if (supportedUnits.Count == 0)
                    {
                        if (unit != "")
                        {
                            cell.Value = cell.Text.Replace(unit, "");
                            if (m_e != null)
                            {
                                m_e.Entry = cell.Text;
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Coordinates and CellInfo serve the code only; hiding them leaves value, detail and
        /// suggested fix visible.
        /// </summary>
        private void kryptonDataGridViewValidation_DataBindingComplete(object sender, DataGridViewBindingCompleteEventArgs e)
        {
            kryptonDataGridViewValidation.Columns["Coordinates"].Visible = false;
            kryptonDataGridViewValidation.Columns["CellInfo"].Visible = false;
            kryptonDataGridViewValidation.ClearSelection();
            kryptonDataGridViewValidation.AutoResizeColumns();
        }

        /// <summary>
        /// A click on an issue row activates the referenced cell in the sheet; in Normalize mode a
        /// click in the button column also normalizes that column and revalidates. Clicks on the
        /// column header row (index -1) are ignored, and the row is taken from the table matching
        /// the current action.
        /// </summary>
        public void kryptonDataGridViewValidation_CellMouseUp(object sender, DataGridViewCellMouseEventArgs e)
        {
            if (e.RowIndex < 0)
            {
                return;
            }
            workbookViewDataGrid.GetLock();
            try
            {
                DataRow row = null;
                switch (m_validationAction)
                {
                    case GlobalDefinitions.ValidationAction.FixHeaders:
                        row = m_headerTable.Rows[e.RowIndex];
                        break;
                    case GlobalDefinitions.ValidationAction.FixData:
                        row = m_dataTable.Rows[e.RowIndex];
                        break;
                    case GlobalDefinitions.ValidationAction.Normalize:
                        row = m_normalizationTable.Rows[e.RowIndex];
                        break;
                }

                if (row == null)
                {
                    return;
                }
                JumpToColumn(row["Coordinates"].ToString());

                if (m_validationAction == GlobalDefinitions.ValidationAction.Normalize)
                {
                    if (this.kryptonDataGridViewValidation.Columns[e.ColumnIndex].Name == "Normalize Units")
                    {
                        Normalize(row["Coordinates"].ToString(), true);
                    }
                }
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
        }

        /// <summary>
        /// Addresses are stored in absolute form such as '$C$1'; the '$' signs are removed before
        /// activating. Empty coordinates, used for file-level and missing-column rows, do nothing.
        /// </summary>
        private void JumpToColumn(string coordinates)
        {
            if (m_costObjectsWS == null)
                return;
            string temp = coordinates.Replace("$", "");
            if (!String.IsNullOrEmpty(temp))
            {
                m_costObjectsWS.Cells[temp].Activate();
            }
        }

        public void kryptonButtonAction_Click(object sender, EventArgs e)
        {
            ButtonActionClicked();
        }

        /// <summary>
        /// Dispatches on the current action. The ValidationAction setter shows the button only for
        /// OK and Normalize, so the other branches run only when this public method is called
        /// directly. OK records the confirmation and closes through CloseLogic, which then builds
        /// the import source.
        /// </summary>
        public void ButtonActionClicked()
        {
            switch (m_validationAction)
            {
                case GlobalDefinitions.ValidationAction.FixHeaders:
                    FixHeaders();
                    break;
                case GlobalDefinitions.ValidationAction.FixData:
                    FixData();
                    break;
                case GlobalDefinitions.ValidationAction.Normalize:
                    NormalizeAll();
                    break;
                case GlobalDefinitions.ValidationAction.Save:
                    Save();
                    break;
                case GlobalDefinitions.ValidationAction.OK:
                    m_OKButtonClicked = true;
                    this.Close();
                    break;
                default:
                    break;
            }
        }

        /// <summary>
        /// Applies automatic suggestions: for a missing value type on an existing property or a
        /// missing unit, the header is replaced by the suggested text; other codes are left for the
        /// user. A revalidation follows under its own lock.
        /// </summary>
        void FixHeaders()
        {
            workbookViewDataGrid.GetLock();
            try
            {
                foreach (DataRow aRow in m_headerTable.Rows)
                {
                    GlobalDefinitions.SpreadSheetGearCellInfo cellInfo = (GlobalDefinitions.SpreadSheetGearCellInfo)aRow["CellInfo"];
                    string position = aRow["Coordinates"].ToString().Replace("$", "");

                    IRange columnHeader = m_costObjectsWS.Cells[position];
                    switch (cellInfo.UNC.ErrorCode)
                    {
                        case GlobalDefinitions.DataTypeValidationErrorCode.ExistingPropertyMissingValueType:
                        case GlobalDefinitions.DataTypeValidationErrorCode.MissingUnit:
                            columnHeader.Value = cellInfo.SuggestedFix;
                            break;
                        case GlobalDefinitions.DataTypeValidationErrorCode.ObjectIsNull:
                        case GlobalDefinitions.DataTypeValidationErrorCode.NewPropertyMissingValueType:
                        case GlobalDefinitions.DataTypeValidationErrorCode.UnitNotSupport:
                            break;
                    }
                }
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
            ValidateAll(false);
        }

        /// <summary>
        /// Walks the data issues without changing any cell, then revalidates.
        /// </summary>
        void FixData()
        {
            workbookViewDataGrid.GetLock();
            try
            {
                foreach (DataRow aRow in m_dataTable.Rows)
                {
                    GlobalDefinitions.SpreadSheetGearCellInfo cellInfo = (GlobalDefinitions.SpreadSheetGearCellInfo)aRow["CellInfo"];
                    string position = aRow["Coordinates"].ToString().Replace("$", "");

                    IRange cell = m_costObjectsWS.Cells[position];
                    switch (cellInfo.UNC.ErrorCode)
                    {
                        case GlobalDefinitions.DataTypeValidationErrorCode.ObjectIsNull:
                            break;
                    }
                }
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
            ValidateAll(false);
        }

        /// <summary>
        /// Collects the coordinates first, normalizes each column without revalidating, and
        /// validates once at the end instead of once per column.
        /// </summary>
        public void NormalizeAll()
        {
            if (m_normalizationTable == null)
            {
                return;
            }
            List<string> coordinatesList = new List<string>();
            foreach (DataRow aRow in m_normalizationTable.Rows)
            {
                string coordinates = aRow["Coordinates"].ToString();
                coordinatesList.Add(coordinates);
            }
            foreach (string coordinates in coordinatesList)
            {
                Normalize(coordinates, false);
            }
            ValidateAll(false);
        }

        /// <summary>
        /// Converts every queued value of the header at coordinates into the header's units. Each
        /// cell's bracketed suffix is stripped; a temporal string is reduced to its first date or
        /// labor value and always converted, while other values are converted only when
        /// NeedUpdateValueWithUnits returns true. Data rows are unlocked for the writes and
        /// relocked after; doValidation decides whether a pass follows.
        /// </summary>
        void Normalize(string coordinates, bool doValidation)
        {
            workbookViewDataGrid.GetLock();
            try
            {
                UnlockCellsInSheet(m_costObjectsWS);
                IRange cells = m_costObjectsWS.Cells[coordinates];
                string mangledPropertyName = cells.Text;
                int columnIndex = cells.Column;

                string nonMangledName = "";
                string valueTypeShortName = "";
                string unit = "";
                Kind kind = Kind.Attribute;

                ApplicationSpace.Workspace.ParseHeader(mangledPropertyName, ref nonMangledName, ref valueTypeShortName, ref unit, ref kind);
                string columnName = nonMangledName.ToLower();

                if (ApplicationSpace.Workspace.Project.TempNormalizeDict.ContainsKey(columnName))
                {
                    foreach (KeyValuePair<Guid, UnitConversion> pair in ApplicationSpace.Workspace.Project.TempNormalizeDict[columnName])
                    {
                        string objectId = pair.Key.ToString();
                        UnitConversion userValueKey = pair.Value;
                        //get rowIndex based on objectId
                        int rowIndex = m_IdToRowIndexDict[objectId];
                        IRange cellRange = m_costObjectsWS.Cells[rowIndex, columnIndex];

                        string originalValueString = cellRange.Value.ToString();
                        int bracketIndex = originalValueString.IndexOf("(");
                        if (bracketIndex >= 0)
                        {
                            originalValueString = originalValueString.Substring(0, bracketIndex).Trim();
                        }

                        if (GlobalDefinitions.IsTemporalDataString(originalValueString))
                        {
                            List<double> timeSpans = new List<double>();
                            string transPattern = "";
                            string temporalString = string.Copy(originalValueString);
                            double firstDateOrLabor = 0;
                            GlobalDefinitions.ParseTemporalDataString(temporalString, ref transPattern, ref firstDateOrLabor, ref timeSpans);
                            originalValueString = firstDateOrLabor.ToString();
                            ConvertCellValue(cellRange, userValueKey, originalValueString, unit);
                        }
                        else
                        {
                            if (ApplicationSpace.Workspace.NeedUpdateValueWithUnits(valueTypeShortName, unit, userValueKey) == true)
                            {
                                ConvertCellValue(cellRange, userValueKey, originalValueString, unit);
                            }
                        }
                    }
                }

                LockCellsInSheet(m_costObjectsWS, false);
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }

            if (doValidation)
            {
                ValidateAll(false);
            }
        }

        /// <summary>
        /// Parses the displayed number in the current culture, converts it from the queued
        /// definition to the column's type, kind and unit (for currency, the column's symbol,
        /// country and base year), and writes the result. The cell is set to General format and,
        /// when its text parses, rewritten with the round-trip 'R' string. The queued definition
        /// then takes the column's units and the converted value, so it describes the cell as now
        /// stored.
        /// </summary>
        void ConvertCellValue(IRange cellRange, UnitConversion srcUNC, string originalValueString, string unit)
        {
            //convert the cell value into the column's unit
            double originalValue = Convert.ToDouble(originalValueString);

            // srcUNC is the object held in TempNormalizeDict, so updating it here changes the
            // queued entry itself.
            srcUNC.Value = originalValue;

            UnitConversion destUNC = new UnitConversion();
            destUNC.ValueTypeShortName = srcUNC.ValueTypeShortName;
            destUNC.Kind = srcUNC.Kind;
            destUNC.Unit = unit;
            string currencyUnit = "";
            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(srcUNC.ValueTypeShortName))
            {
                string destDenominatorUnit = "";
                string destCountryCode = "";
                DateTime destEconomicBaseYear = DateTime.MinValue;
                ApplicationSpace.Workspace.ParseCurrencyUnits(unit, ref currencyUnit, ref destDenominatorUnit, ref destCountryCode, ref destEconomicBaseYear);
                destUNC.CountryCode = destCountryCode;
                destUNC.EconomicBaseYear = destEconomicBaseYear;
                destUNC.Unit = currencyUnit;
            }

            ApplicationSpace.DataUnitConversionEngine.ConvertUnits(srcUNC, destUNC);

            cellRange.Value = destUNC.Value;
            cellRange.NumberFormat = "General";
            double doubleValue = 0d;
            if (double.TryParse(cellRange.Text, out doubleValue))
            {
                cellRange.Value = doubleValue.ToString("R");
            }

            srcUNC.Value = destUNC.Value;
            if (ApplicationSpace.Workspace.DataTypes.IsCurrency(srcUNC.ValueTypeShortName))
            {
                srcUNC.Unit = currencyUnit;
            }
            else
            {
                srcUNC.Unit = destUNC.Unit;
            }

            srcUNC.EconomicBaseYear = destUNC.EconomicBaseYear;
            srcUNC.CountryCode = destUNC.CountryCode;
        }

        void Save()
        {
            workbookViewDataGrid.GetLock();
            try
            {
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
        }

        /// <summary>
        /// Turns the validated sheet into the import data set. It reads 'Cost Objects' into a
        /// DataTable, records each property's definition under its lower-cased mangled name in
        /// TempMangledColumnNameUNCDict, and calls UpdateProject with requireToDeleteCache true
        /// only for workbook sources. For workbook sources the columns carry the file's names with
        /// definitions during UpdateProject and get their listed names back afterwards. Definitions
        /// are then stripped from the names and the data set gets a copy of the property table plus
        /// the cost objects table. Errors set Cancel and show the message.
        /// </summary>
        void GenerateImportSource()
        {
            workbookViewDataGrid.GetLock();
            try
            {
                if (m_costObjectsWS.Cells.CurrentRegion == null)
                {
                    return;
                }

                DataTable costObjectsTable = GlobalDefinitions.GetDataTableFromSpreadSheetGear(workbookViewDataGrid, "Cost Objects", false, false, false);

                bool requireToDeleteCache = false;
                if (m_importDataTable == null)
                {
                    requireToDeleteCache = true;
                }

                List<string> originalColumnNameList = new List<string>();
                for (int i = 0; i < costObjectsTable.Columns.Count; i++)
                {
                    originalColumnNameList.Add(costObjectsTable.Columns[i].ColumnName);
                }

                foreach (DataColumn aColumn in costObjectsTable.Columns)
                {
                    string header = aColumn.ColumnName;
                    if (!IsReservedColumnName(header))
                    {
                        string nonMangledName = "";
                        string valueTypeShortName = "";
                        string unit = "";
                        Kind kind = Kind.Attribute;
                        ApplicationSpace.Workspace.ParseHeader(header, ref nonMangledName, ref valueTypeShortName, ref unit, ref kind);

                        UnitConversion currentUNC = new UnitConversion();
                        currentUNC.ValueTypeShortName = valueTypeShortName;
                        currentUNC.Unit = unit;
                        currentUNC.Kind = kind;

                        // Only CalibratedInput columns are flagged calibrated.
                        currentUNC.CalibColumnInfo.Calibrated = currentUNC.Kind == Kind.CalibratedInput;

                        if (ApplicationSpace.Workspace.DataTypes.IsCurrency(valueTypeShortName))
                        {
                            string denominatorUnits = "";
                            string countryCode = "";
                            string countryCodeWithColon = "";
                            string currencySymbol = "";
                            DateTime economicBaseYear = DateTime.MinValue;
                            ApplicationSpace.Workspace.ParseCurrencyUnits(unit, ref currencySymbol, ref denominatorUnits, ref countryCodeWithColon, ref economicBaseYear);
                            countryCode = countryCodeWithColon;
                            currentUNC.Unit = currencySymbol;
                            currentUNC.CountryCode = countryCode;
                            currentUNC.EconomicBaseYear = economicBaseYear;
                        }

                        string mangledPropertyName = ApplicationSpace.Workspace.Project.GetMangledColumnName(nonMangledName, kind,
                                                                        ApplicationSpace.Workspace.Project.TempInputLongNameLowerCaseToUNCDict,
                                                                        ApplicationSpace.Workspace.Project.TempOutputLongNameLowerCaseToUNCDict,
                                                                        ApplicationSpace.Workspace.Project.TempAttributeLongNameLowerCaseToUNCDict,

                                                                        ApplicationSpace.Workspace.Project.InputLongNameLowerCaseToUNCDict,
                                                                        ApplicationSpace.Workspace.Project.OutputLongNameLowerCaseToUNCDict,
                                                                        ApplicationSpace.Workspace.Project.AttributeLongNameLowerCaseToUNCDict);
                        // When the project needs a different name, this column's entry in the list
                        // is rewritten, so the restored column name carries the mangled name.
                        if (mangledPropertyName != nonMangledName)
                        {
                            originalColumnNameList[aColumn.Ordinal] = originalColumnNameList[aColumn.Ordinal].Replace(nonMangledName, mangledPropertyName);
                        }

                        // Add throws for a name already present, which the catch below turns into
                        // Cancel.
                        ApplicationSpace.Workspace.Project.TempMangledColumnNameUNCDict.Add(mangledPropertyName.ToLower(), currentUNC.Copy());

                        if (m_importDataTable == null)
                        {
                            // The map is filled only by MangleColumnName, which runs only for
                            // workbook sources, hence the guard.
                            string origianlName = m_mangledNameToOriginalNameDict[mangledPropertyName];
                            aColumn.ColumnName = ContructColumnNameWithUNCInfo(origianlName, currentUNC);
                        }
                    }
                }

                ApplicationSpace.Workspace.UpdateProject(costObjectsTable, requireToDeleteCache);

                if (m_importDataTable == null)
                {
                    for (int i = 0; i < costObjectsTable.Columns.Count; i++)
                    {
                        costObjectsTable.Columns[i].ColumnName = originalColumnNameList[i];
                    }
                }

                //clear temp UNC info in header
                RemoveUNCInfo(costObjectsTable);

                ApplicationSpace.Workspace.ImportSourceDataSet = new DataSet();
                ApplicationSpace.Workspace.ImportSourceDataSet.Tables.Add(m_propertyTable.Copy());
                ApplicationSpace.Workspace.ImportSourceDataSet.Tables.Add(costObjectsTable);

                // OK is set only after the data set is complete.
                m_dr = System.Windows.Forms.DialogResult.OK;
            }
            catch (System.Exception e)
            {
                m_dr = System.Windows.Forms.DialogResult.Cancel;
                ApplicationSpace.EvroRixMessageBox.Show(e.Message);
            }
            finally
            {
                workbookViewDataGrid.ReleaseLock();
            }
        }

        /// <summary>
        /// Except at application exit or system shutdown, the close is cancelled and the window
        /// hidden instead, so the form and its loaded workbook outlive the close. CloseLogic still
        /// runs for each such attempt.
        /// </summary>
        private void ImportValidation_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.ApplicationExitCall ||
                e.CloseReason == CloseReason.WindowsShutDown ||
                e.CloseReason == CloseReason.TaskManagerClosing)
            {
                return;
            }
            CloseLogic();
            this.Hide();
            e.Cancel = true;
        }

        /// <summary>
        /// Declared new, so callers holding a Form or KryptonForm reference reach the base Close,
        /// which goes through ImportValidation_FormClosing and also runs CloseLogic. Here the form
        /// is only hidden after CloseLogic, so the instance and its workbook remain.
        /// </summary>
        public new void Close()
        {
            CloseLogic();
            this.Hide();
        }

        /// <summary>
        /// Decides the outcome of a close: a valid result confirmed by the OK action builds the
        /// import source, drops edit-start definitions and raises OnImportValidationFormClosed;
        /// otherwise every field is reset, the project's temp containers are cleared and the result
        /// is Cancel. Both flags end false, so a repeated close without revalidation takes the
        /// cancel path.
        /// </summary>
        public void CloseLogic()
        {
            if (m_isValid == true && m_OKButtonClicked)
            {
                GenerateImportSource();
                m_propertyNameToUNCDict.Clear();
                if (this.OnImportValidationFormClosed != null)
                {
                    this.OnImportValidationFormClosed(this, new System.EventArgs());
                }
            }
            else
            {
                ResetAllVariables();
                ApplicationSpace.Workspace.Project.ClearTempContainers();
                m_dr = System.Windows.Forms.DialogResult.Cancel;
            }

            m_isValid = false;
            m_OKButtonClicked = false;
        }

        public void kryptonButtonCancel_Click(object sender, EventArgs e)
        {
            // Clearing m_isValid first sends CloseLogic down the cancel path even when validation
            // had passed.
            m_isValid = false;
            Close();
        }

        /// <summary>
        /// Container for non-control components, disposed in Dispose; the fields below are the
        /// controls built by InitializeComponent.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private KryptonManager kryptonManager;
        private KryptonPalette kryptonPaletteSparkleOrange;
        private WorkbookView workbookViewDataGrid;
        private KryptonLabel kryptonLabelValidationErrorCorrection;
        private KryptonButton kryptonButtonAction;
        private KryptonDataGridView kryptonDataGridViewValidation;
        private KryptonButton kryptonButtonCancel;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanelError;
        private KryptonSplitContainer kryptonSplitContainer1;
        private KryptonPalette kryptonPaletteOffice2010Blue;

        /// <summary>
        /// Disposes the component container when disposing; the base form disposes its child
        /// controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the layout: a horizontal split with the workbook view on top and, below, a
        /// three-row table holding the action label, the read-only issue grid spanning all columns,
        /// and the action and Cancel buttons. It wires the edit, click, data-binding and closing
        /// handlers used above; the action button starts hidden until ValidationAction shows it.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ImportValidationForm));
            this.kryptonManager = new KryptonManager(this.components);
            this.kryptonPaletteOffice2010Blue = new KryptonPalette(this.components);
            this.kryptonPaletteSparkleOrange = new KryptonPalette(this.components);
            this.workbookViewDataGrid = new WorkbookView();
            this.tableLayoutPanelError = new System.Windows.Forms.TableLayoutPanel();
            this.kryptonButtonAction = new KryptonButton();
            this.kryptonDataGridViewValidation = new KryptonDataGridView();
            this.kryptonButtonCancel = new KryptonButton();
            this.kryptonLabelValidationErrorCorrection = new KryptonLabel();
            this.kryptonSplitContainer1 = new KryptonSplitContainer();
            this.tableLayoutPanelError.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewValidation)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1.Panel1)).BeginInit();
            this.kryptonSplitContainer1.Panel1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1.Panel2)).BeginInit();
            this.kryptonSplitContainer1.Panel2.SuspendLayout();
            this.kryptonSplitContainer1.SuspendLayout();
            this.SuspendLayout();
            // 
            // kryptonManager
            // 
            this.kryptonManager.GlobalPalette = this.kryptonPaletteOffice2010Blue;
            this.kryptonManager.GlobalPaletteMode = PaletteModeManager.Custom;
            // 
            // workbookViewDataGrid
            // 
            this.workbookViewDataGrid.Dock = System.Windows.Forms.DockStyle.Fill;
            this.workbookViewDataGrid.FormulaBar = null;
            this.workbookViewDataGrid.Location = new System.Drawing.Point(0, 0);
            this.workbookViewDataGrid.Name = "workbookViewDataGrid";
            this.workbookViewDataGrid.Size = new System.Drawing.Size(1053, 471);
            this.workbookViewDataGrid.TabIndex = 0;
            this.workbookViewDataGrid.WorkbookSetState = resources.GetString("workbookViewDataGrid.WorkbookSetState");
            this.workbookViewDataGrid.CellBeginEdit += new CellBeginEditEventHandler(this.workbookViewDataGrid_CellBeginEdit);
            this.workbookViewDataGrid.CellEndEdit += new CellEndEditEventHandler(this.workbookViewDataGrid_CellEndEdit);
            // 
            // tableLayoutPanelError
            // 
            this.tableLayoutPanelError.ColumnCount = 3;
            this.tableLayoutPanelError.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 75F));
            this.tableLayoutPanelError.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 15F));
            this.tableLayoutPanelError.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 10F));
            this.tableLayoutPanelError.Controls.Add(this.kryptonButtonAction, 1, 2);
            this.tableLayoutPanelError.Controls.Add(this.kryptonDataGridViewValidation, 0, 1);
            this.tableLayoutPanelError.Controls.Add(this.kryptonButtonCancel, 2, 2);
            this.tableLayoutPanelError.Controls.Add(this.kryptonLabelValidationErrorCorrection, 0, 0);
            this.tableLayoutPanelError.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tableLayoutPanelError.Location = new System.Drawing.Point(0, 0);
            this.tableLayoutPanelError.Name = "tableLayoutPanelError";
            this.tableLayoutPanelError.RowCount = 3;
            this.tableLayoutPanelError.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30F));
            this.tableLayoutPanelError.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100F));
            this.tableLayoutPanelError.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            this.tableLayoutPanelError.Size = new System.Drawing.Size(1053, 194);
            this.tableLayoutPanelError.TabIndex = 5;
            // 
            // kryptonButtonAction
            // 
            this.kryptonButtonAction.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonButtonAction.Location = new System.Drawing.Point(792, 157);
            this.kryptonButtonAction.Name = "kryptonButtonAction";
            this.kryptonButtonAction.Size = new System.Drawing.Size(151, 34);
            this.kryptonButtonAction.TabIndex = 3;
            this.kryptonButtonAction.Visible = false;
            this.kryptonButtonAction.Click += new System.EventHandler(this.kryptonButtonAction_Click);
            // 
            // kryptonDataGridViewValidation
            // 
            this.kryptonDataGridViewValidation.AllowUserToAddRows = false;
            this.kryptonDataGridViewValidation.AllowUserToDeleteRows = false;
            this.kryptonDataGridViewValidation.AllowUserToResizeRows = false;
            this.kryptonDataGridViewValidation.ColumnHeadersHeight = 30;
            this.tableLayoutPanelError.SetColumnSpan(this.kryptonDataGridViewValidation, 3);
            this.kryptonDataGridViewValidation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonDataGridViewValidation.Location = new System.Drawing.Point(3, 33);
            this.kryptonDataGridViewValidation.Name = "kryptonDataGridViewValidation";
            this.kryptonDataGridViewValidation.ReadOnly = true;
            this.kryptonDataGridViewValidation.RowHeadersVisible = false;
            this.kryptonDataGridViewValidation.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect;
            this.kryptonDataGridViewValidation.Size = new System.Drawing.Size(1047, 118);
            this.kryptonDataGridViewValidation.TabIndex = 2;
            this.kryptonDataGridViewValidation.TabStop = false;
            this.kryptonDataGridViewValidation.CellMouseUp += new System.Windows.Forms.DataGridViewCellMouseEventHandler(this.kryptonDataGridViewValidation_CellMouseUp);
            this.kryptonDataGridViewValidation.DataBindingComplete += new System.Windows.Forms.DataGridViewBindingCompleteEventHandler(this.kryptonDataGridViewValidation_DataBindingComplete);
            // 
            // kryptonButtonCancel
            // 
            this.kryptonButtonCancel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonButtonCancel.Location = new System.Drawing.Point(949, 157);
            this.kryptonButtonCancel.Name = "kryptonButtonCancel";
            this.kryptonButtonCancel.Size = new System.Drawing.Size(101, 34);
            this.kryptonButtonCancel.TabIndex = 4;
            this.kryptonButtonCancel.Values.Text = "Cancel";
            this.kryptonButtonCancel.Click += new System.EventHandler(this.kryptonButtonCancel_Click);
            // 
            // kryptonLabelValidationErrorCorrection
            // 
            this.kryptonLabelValidationErrorCorrection.Location = new System.Drawing.Point(3, 3);
            this.kryptonLabelValidationErrorCorrection.Name = "kryptonLabelValidationErrorCorrection";
            this.kryptonLabelValidationErrorCorrection.Size = new System.Drawing.Size(214, 23);
            this.kryptonLabelValidationErrorCorrection.StateCommon.ShortText.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.kryptonLabelValidationErrorCorrection.TabIndex = 1;
            this.kryptonLabelValidationErrorCorrection.Values.Text = "Validation Error Correction";
            // 
            // kryptonSplitContainer1
            // 
            this.kryptonSplitContainer1.Cursor = System.Windows.Forms.Cursors.Default;
            this.kryptonSplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.kryptonSplitContainer1.Location = new System.Drawing.Point(0, 0);
            this.kryptonSplitContainer1.Name = "kryptonSplitContainer1";
            this.kryptonSplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // kryptonSplitContainer1.Panel1
            // 
            this.kryptonSplitContainer1.Panel1.Controls.Add(this.workbookViewDataGrid);
            // 
            // kryptonSplitContainer1.Panel2
            // 
            this.kryptonSplitContainer1.Panel2.Controls.Add(this.tableLayoutPanelError);
            this.kryptonSplitContainer1.Size = new System.Drawing.Size(1053, 670);
            this.kryptonSplitContainer1.SplitterDistance = 471;
            this.kryptonSplitContainer1.TabIndex = 1;
            // 
            // ImportValidationForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(1053, 670);
            this.Controls.Add(this.kryptonSplitContainer1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "ImportValidationForm";
            this.Text = "Import Validation";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.ImportValidation_FormClosing);
            this.tableLayoutPanelError.ResumeLayout(false);
            this.tableLayoutPanelError.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonDataGridViewValidation)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1.Panel1)).EndInit();
            this.kryptonSplitContainer1.Panel1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1.Panel2)).EndInit();
            this.kryptonSplitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.kryptonSplitContainer1)).EndInit();
            this.kryptonSplitContainer1.ResumeLayout(false);
            this.ResumeLayout(false);
        }
    }
}
