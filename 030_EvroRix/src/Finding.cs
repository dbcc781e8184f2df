/*
 * Keeps one finding's metadata, filter conditions, property and data-grid tables, and an ordered
 * set of FindingContent items, and moves them to and from an Excel workbook through
 * SpreadsheetGear. ToExcelFile turns the default sheet into a "Definition" sheet through
 * WriteDefinition and then adds one sheet per content item. FromExcelFile sends the sheet named
 * "Definition" to ReadDefinition and turns every other sheet into a new FindingContent, keyed by
 * its Name. The table blocks on the Definition sheet are found again through workbook defined
 * names that the writer registers. Copy gives a deep copy that keeps the same Id.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Data;
using SpreadsheetGear;
using SpreadsheetGear.Data;
using static EvroRix.ApplicationSpace;
using static EvroRix.GlobalDefinitions;

namespace EvroRix
{
    public class Finding
    {
        public Guid Id { get; set; }
        public FindingType Type { get; set; }
        public string Name { get; set; }
        public string Version { get; set; }
        public FilterConditions FilterConditions { get; set; }
        public DataTable PropertyDataTable { get; set; }
        public DataTable DataGridDataTable { get; set; }
        public Int64 Observations { get; set; }
        public string Description { get; set; }
        public UpdateValidation UpdateValidation { get; set; }
        public OrderedDictionary FindingContents { get; set; }
        private FindingContent _selectedFindingContent;
        /// <summary>
        /// The getter picks a default on its own only for an InputFinding with exactly one content
        /// item, and caches it in the field. With zero or several items, or another type, it
        /// returns whatever was last set, which may be null.
        /// </summary>
        public FindingContent SelectedFindingContent
        {
            get
            {
                if ((_selectedFindingContent == null && this.Type == FindingType.InputFinding  && FindingContents.Count == 1))
                {
                    _selectedFindingContent = (FindingContent)FindingContents[0];
                }

                return _selectedFindingContent;
            }
            set { _selectedFindingContent = value; }
        }

        /// <summary>
        /// Every collection and table starts empty rather than null, so Copy, WriteDefinition and
        /// FromExcelFile can use them at once.
        /// </summary>
        public Finding()
        {
            Id = System.Guid.NewGuid();
            Type = FindingType.InputFinding;
            Version = ApplicationInfo.GetVersion();
            FilterConditions = new FilterConditions();
            FindingContents = new OrderedDictionary();
            PropertyDataTable = new DataTable();
            DataGridDataTable = new DataTable();
            SelectedFindingContent = null;
            Observations = 0;
            Description = string.Empty;
            UpdateValidation = new UpdateValidation();
        }

        public Finding Copy()
        {
            Finding finding = new Finding();
            finding.Id = Id;
            finding.Name = Name;
            finding.Type = Type;
            finding.Version = Version;
            finding.FilterConditions = FilterConditions.Copy();
            finding.PropertyDataTable = PropertyDataTable.Copy();
            finding.DataGridDataTable = DataGridDataTable.Copy();
            finding.Observations = Observations;
            finding.Description = Description;
            // The constructor already created an UpdateValidation for the new finding, so this
            // line calls Copy on that instance with the source's object as argument instead of
            // assigning a new one.
            finding.UpdateValidation.Copy(UpdateValidation);
            // Each content item is copied under its original key, so the copy keeps the source's
            // order and keys.
            foreach (DictionaryEntry entry in FindingContents)
                finding.FindingContents.Add(entry.Key, ((FindingContent)(entry.Value)).Copy());
            // The selection is looked up by Name in the copy's own dictionary, so it points at the
            // copied item, not the source's. This relies on keys being content Names, as
            // FromExcelFile adds them. A missing key makes OrderedDictionary return null.
            if (SelectedFindingContent != null)
                finding.SelectedFindingContent = (FindingContent)finding.FindingContents[SelectedFindingContent.Name];

            return finding;
        }

        /// <summary>
        /// Returns true for a null table as well as for one with zero rows.
        /// </summary>
        public bool IsDataTableEmpty(DataTable dt)
        {
            if (dt == null || dt.Rows.Count == 0) return true;
            return false;
        }

        /// <summary>
        /// Writes six name/value rows from A1 without headers. Then, for each of FilterConditions,
        /// Property and DataGrid that is not empty, it writes a bold title cell, puts the table in
        /// the next cell found, and registers a defined name for it. calibratedColNames is filled
        /// here and read later by the content sheets.
        /// </summary>
        private void WriteDefinition(IWorksheet worksheet, Boolean forCalibrationRun, List<string> calibratedColNames)
        {
            if (worksheet == null) return;
            worksheet.Name = "Definition";
            IRange cell = worksheet.Cells["A1"];
            DataTable dt = CreateNameValueDataTable();
            dt.Rows.Add(new object[] { "Id", Id.ToString() });
            dt.Rows.Add(new object[] { "Name", Name });
            dt.Rows.Add(new object[] { "Type", Type.ToString() });
            dt.Rows.Add(new object[] { "Observations", Observations });
            dt.Rows.Add(new object[] { "Description", Description });
            dt.Rows.Add(new object[] { "Version", Version });

            cell.CopyFromDataTable(dt, SetDataFlags.NoColumnHeaders);
            INames names = worksheet.Workbook.Names;
            if (!FilterConditions.IsEmptyCondition() )
            {
                string nextACellString = GetNextACellString(worksheet, 2);
                worksheet.Cells[nextACellString].Value = "FilterConditions";
                worksheet.Cells[nextACellString].Font.Bold = true;
                nextACellString = GetNextACellString(worksheet, 1);
                cell = worksheet.Cells[nextACellString];
                FilterConditions.ToExcelWorksheet(cell);
                names.Add(GetDefinedName(worksheet, "FilterConditions"), GetDefineNameString(cell));
            }

            if (!IsDataTableEmpty(PropertyDataTable))
            {
                string nextACellString = GetNextACellString(worksheet, 2);
                worksheet.Cells[nextACellString].Value = "Property";
                worksheet.Cells[nextACellString].Font.Bold = true;
                nextACellString = GetNextACellString(worksheet, 1);
                cell = worksheet.Cells[nextACellString];
                cell.CopyFromDataTable(PropertyDataTable, SetDataFlags.None);
                names.Add(GetDefinedName(worksheet, "Property"), GetDefineNameString(cell));
            }

            if (!IsDataTableEmpty(DataGridDataTable))
            {
                string nextACellString = GetNextACellString(worksheet, 2);
                worksheet.Cells[nextACellString].Value = "DataGrid";
                worksheet.Cells[nextACellString].Font.Bold = true;
                nextACellString = GetNextACellString(worksheet, 1);
                cell = worksheet.Cells[nextACellString];

                // Copy DataGrid table to a temp table and adjust the column names
                DataTable tempDataGridTable = DataGridDataTable.Clone();
                // Clone copies only the schema, so the Id column's type can still be changed
                // before any rows exist. ImportRow then stores each Id as a string.
                tempDataGridTable.Columns["Id"].DataType = typeof(System.String);
                foreach (DataRow row in DataGridDataTable.Rows)
                {
                    tempDataGridTable.ImportRow(row);
                }
                foreach (DataColumn col in tempDataGridTable.Columns)
                {
                    // Renaming a column changes only its name, not which columns are in the
                    // collection, so renaming while looping over Columns is allowed.
                    string colNewName = ApplicationSpace.Workspace.GetAdjustedColumnNameWithUNCInfo(col.ColumnName, true);
                    // Only columns whose original name ends in "_metric" are changed, and only in
                    // calibration runs. Replace then removes every "_metric" in the adjusted name,
                    // not just the last one.
                    if (forCalibrationRun && col.ColumnName.EndsWith("_metric"))
                        colNewName = colNewName.Replace("_metric",string.Empty);

                    // The original column name is recorded, not the adjusted one.
                    if (colNewName.EndsWith("CalibratedInput)")) calibratedColNames.Add(col.ColumnName);

                    tempDataGridTable.Columns[col.ColumnName].ColumnName = colNewName;
                }

                cell.CopyFromDataTable(tempDataGridTable, SetDataFlags.None);
                names.Add(GetDefinedName(worksheet, "DataGrid"), GetDefineNameString(cell));
            }
        }

        /// <summary>
        /// Reads name/value pairs from columns A and B of the used range and stops at the first row
        /// with an empty name. Rows with unknown names are ignored, and the Version row is never
        /// read back.
        /// </summary>
        private void ReadDefinition(IWorksheet worksheet)
        {
            if (worksheet == null)
                return;
            IRange usedRange = worksheet.UsedRange;
            for (int rowIndex = 0; rowIndex < usedRange.RowCount; rowIndex++)
            {
                string paramName = usedRange[rowIndex, 0].Text;
                string paramTextValue = usedRange[rowIndex, 1].Text;
                object paramValue = usedRange[rowIndex, 1].Value;

                if (string.IsNullOrEmpty(paramName))
                    break;
                if (paramName == "Id")
                {
                    // Only the two transactional edit states keep the Id stored in the file. In
                    // any other state a new Guid is generated.
                    if (ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalEdit || ApplicationSpace.ApplicationState == GlobalDefinitions.ApplicationState.TransactionalFullEdit)
                        Id = Guid.Parse(paramTextValue);
                    else
                        Id = Guid.NewGuid();
                }    
                else if (paramName == "Name")
                    Name = paramTextValue;
                else if (paramName == "Type")
                {
                    // When ALLCOSTOBJECTFINDING is set, the type cell is ignored.
                    if (ALLCOSTOBJECTFINDING)    
                        Type = FindingType.CostObjectFinding;
                    else 
                    {
                        FindingType tempType = FindingType.InputFinding;
                        // If the text cannot be parsed as a FindingType, the type falls back to
                        // InputFinding.
                        if (Enum.TryParse(paramValue.ToString(), out tempType))
                            Type = tempType;
                        else
                            Type = FindingType.InputFinding;
                    }
                } 
                else if (paramName == "Observations")
                    Observations = Convert.ToInt64(paramValue);
                else if (paramName == "Description")
                    Description = paramTextValue;
            }

            // Defined names are scanned across the whole workbook and matched against the names
            // WriteDefinition built for this sheet, so each table block is found by name, not by
            // position.
            foreach (IName definedName in worksheet.Workbook.Names)
            {
                if (definedName.Name == GetDefinedName(worksheet, "FilterConditions"))
                    FilterConditions.FromExcelWorksheet(definedName.RefersToRange);
                else if (definedName.Name == GetDefinedName(worksheet, "Property"))
                    ParsePropertyTable(definedName.RefersToRange, this);
                else if (definedName.Name == GetDefinedName(worksheet, "DataGrid"))
                    ParseDataGridTable(definedName.RefersToRange, this);
            }
        }

        /// <summary>
        /// Reads the range as formatted text, so every value comes back as display text. A null
        /// range or an empty DataSet leaves the current table unchanged.
        /// </summary>
        public static void ParsePropertyTable(IRange range, Finding finding)
        {
            if (range == null)
                return;
            DataSet dataSet = range.GetDataSet(GetDataFlags.FormattedText);
            if (dataSet == null || dataSet.Tables.Count == 0)
                return;
            // Clear empties the old table object before it is replaced, so anything still holding
            // the old reference sees it empty.
            finding.PropertyDataTable.Clear();
            finding.PropertyDataTable = dataSet.Tables[0].Copy();
        }

        /// <summary>
        /// Works like ParsePropertyTable, except that the first table is passed through
        /// GetAdjustedDataTable before it is stored.
        /// </summary>
        public static void ParseDataGridTable(IRange range, Finding finding)
        {
            if (range == null)
                return;
            DataSet dataSet = range.GetDataSet(GetDataFlags.FormattedText);
            if (dataSet == null || dataSet.Tables.Count == 0)
                return;
            finding.DataGridDataTable.Clear();
            DataTable dataTable = dataSet.Tables[0];
            finding.DataGridDataTable = GetAdjustedDataTable(dataTable );
        }

        public void ToExcelFile(string findingFileName, bool forCalibrationRun)
        {
            // The workbook's default "Sheet1" becomes the Definition sheet. Each content item gets
            // a newly added sheet and a 1-based index.
            IWorkbook workbook = Factory.GetWorkbook();
            IWorksheet worksheet = workbook.Worksheets["Sheet1"];
            List<string> calibratedColNames = new List<string>();

            // The Definition sheet is written first because it fills calibratedColNames, which
            // every content sheet then receives.
            WriteDefinition(worksheet, forCalibrationRun, calibratedColNames);
            int worksheetIndex = 1;
            foreach (DictionaryEntry entry in FindingContents)
            {
                worksheet = workbook.Worksheets.Add();
                ((FindingContent)(entry.Value)).ToExcelWorksheet(worksheet, worksheetIndex, forCalibrationRun, calibratedColNames);
                worksheetIndex++;
            }
            // FileFormat.Excel8 saves in the legacy Excel 97–2003 binary format.
            workbook.SaveAs(findingFileName, FileFormat.Excel8);
            workbook.Close();
        }

        public void FromExcelFile(string findingFileName)
        {
            // Sheets are handled in workbook order. A content sheet is given the finding's Id as
            // it stands when that sheet is reached, which is the Id read from the file only if
            // Definition came earlier.
            IWorkbook workbook = Factory.GetWorkbook(findingFileName);
             foreach (IWorksheet worksheet in workbook.Worksheets)
            {
                if (worksheet.Name == "Definition")
                    ReadDefinition(worksheet);
                else 
                {
                    FindingContent findingContent = new FindingContent(Id);
                    findingContent.FromExcelWorksheet(worksheet, this);
                    // Add throws on a duplicate Name, and contents already in the dictionary are
                    // kept, so loading twice into the same finding can fail.
                    FindingContents.Add(findingContent.Name, findingContent);
                }
            }
            workbook.Close();
        }

        /// <summary>
        /// A linear search by content Id over the ordered contents; returns null when no item
        /// matches.
        /// </summary>
        public FindingContent GetFindingContent(Guid findingContentId)
        {
            foreach (DictionaryEntry entry in FindingContents)
            {
                FindingContent findingContent = (FindingContent)(entry.Value);
                if (findingContent.Id == findingContentId)
                   return findingContent;
            }
            return null;
        }

    }
}
