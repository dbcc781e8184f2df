/*
 * Re-checks saved findings against the current workspace data and recomputes their results.
 * UpdateExistingFindings walks each finding: ValidateFinding reruns its filter conditions into
 * _filteredResults and the numeric column list, and only a finding without errors gets a copy of
 * that table, then has each content checked by ValidateFindingContent and, if valid, refreshed by
 * the Update method matching its Method string. Validation also sets the row and column indices
 * the update step reads, so each content is validated right before it is updated. Results,
 * including selected cells in stored grid views, are written back into the Finding and
 * FindingContent objects.
 */
namespace EvroRix
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Data;
    using System.Linq;
    using Trendline;

    public class FindingValidationEngine
    {
        /// <summary>
        /// Row and column of the content's value in _filteredResults, set by ValidateFindingContent
        /// and its Data check; -1 means not found or not yet set.
        /// </summary>
        private int _valueRowIndexInMainGrid;
        private int _valueColIndexInMainGrid;
        /// <summary>
        /// Column names returned by GlobalDefinitions.RebuildCompletedNotAllSameNumericColumnList
        /// for the current filtered table; the curve fit checks require their columns to be in it.
        /// </summary>
        private List<string> _completedNotAllSameNumericColumnList = new List<string>();
        /// <summary>
        /// Rows selected by the current finding's filter conditions; shared by every validate and
        /// update step for that finding.
        /// </summary>
        private DataTable _filteredResults = new DataTable();

        public FindingValidationEngine()
        {
            // SetDefaultValues nulls the list and table, so after construction both fields are
            // null despite their initializers until ValidateFinding runs.
            SetDefaultValues();
        }

        public void SetDefaultValues()
        {
            ResetRowColIndex();
            _completedNotAllSameNumericColumnList = null;
            _filteredResults = null;
        }

        public void ResetRowColIndex()
        {
            _valueRowIndexInMainGrid = -1;
            _valueColIndexInMainGrid = -1;
        }

        public void UpdateExistingFindings(Findings findings)
        {
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.DataGridViewOption = GlobalDefinitions.DataGridViewOption.All;
            ApplicationSpace.Workspace.RibbonBarHomeTabOptions.HiddenColumnList.Clear();
            foreach (Finding finding in findings)
            {
                // Clears the previous finding's table, column list and indices before this
                // finding's validation fills them again.
                SetDefaultValues();
                ValidateFinding(finding);
                if (finding.UpdateValidation.IsValid())//only update valid groups
                {
                    finding.DataGridDataTable = null;
                    // The finding keeps its own copy, so later findings overwriting
                    // _filteredResults do not change it.
                    finding.DataGridDataTable = _filteredResults.Copy();
                    // When the finding fails, this loop is skipped, so its contents keep the
                    // results and validation state they had before.
                    foreach (DictionaryEntry entryPair in finding.FindingContents)
                    {
                        FindingContent findingContent = (FindingContent)entryPair.Value;
                        ValidateFindingContent(findingContent);
                        if (findingContent.UpdateValidation.IsValid())
                        {
                            UpdateFindingContent(finding, findingContent);
                        }
                    }
                }
            }
        }

        private void ValidateFinding(Finding finding)
        {
            finding.UpdateValidation.Clear();

            // Any exception from building or running the query is caught and treated like an empty
            // result, so the finding gets the NotEnoughRows error instead of stopping the loop
            // over findings.
            try
            {
                LinqQuery query = new LinqQuery(finding.FilterConditions, ApplicationSpace.Workspace.EvroRixDBDataTable);
                _filteredResults = query.GenerateDataGridDataTable();
            }
            catch
            {
                _filteredResults = null;
            }
            if (_filteredResults == null || _filteredResults.Rows.Count == 0)
            {
                finding.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.NotEnoughRows, "0 rows");
            }
            // Runs even when the query produced no rows, so one finding can carry both errors.
            _completedNotAllSameNumericColumnList = GlobalDefinitions.RebuildCompletedNotAllSameNumericColumnList(_filteredResults);
            if (_completedNotAllSameNumericColumnList.Count == 0)
            {
                finding.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.NoFullNonSameNumericColumns, "");
            }
        }

        private void ValidateFindingContent(FindingContent fc)
        {
            // Indices are reset first so a content whose checks fail cannot reuse the row or
            // column found for the previous one.
            ResetRowColIndex();
            fc.UpdateValidation.Clear();
            _valueColIndexInMainGrid = _filteredResults.Columns.IndexOf(fc.ColumnName);
            if (_valueColIndexInMainGrid < 0)
            {
                fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.MissingSelectedColumn, fc.ColumnName);
                return;
            }

            // A Method string matching none of these four gets only the column check above.
            if (fc.Method == "Data")
            {
                ValidateDataFindingContent(fc);
            }
            else if (fc.Method == "Distribution")
            {
                ValidateDistributionFindingContent(fc);
            }
            else if (fc.Method == "Curve Fit")
            {
                ValidateCurveFitFindingContent(fc);
            }
            else if (fc.Method == "MultiCurve Fit")
            {
                ValidateMultiCurveFitFindingContent(fc);
            }
        }

        private void ValidateDataFindingContent(FindingContent fc)
        {
            // DBNull cells are compared as 0, so a stored value of 0 also matches an empty cell;
            // equality is exact and the first matching row wins.
            double v = (double)fc.Value.Value;
            for (int i = 0; i < _filteredResults.Rows.Count; i++)
            {
                DataRow dataRow = _filteredResults.Rows[i];
                double value = 0;
                if (dataRow[_valueColIndexInMainGrid] != System.DBNull.Value)
                {
                    value = Convert.ToDouble(dataRow[_valueColIndexInMainGrid]);
                }
                if (value == v)
                {
                    _valueRowIndexInMainGrid = i;
                    break;
                }
            }
            if (_valueRowIndexInMainGrid < 0)
            {
                fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.MissingValue, v.ToString());
            }
        }

        /// <summary>
        /// Distribution content needs only the column lookup already done in
        /// ValidateFindingContent.
        /// </summary>
        private void ValidateDistributionFindingContent(FindingContent fc)
        {
        }

        private void ValidateCurveFitFindingContent(FindingContent fc)
        {
            // Each of the four checks adds its own error, so one content can collect several.
            if (!_filteredResults.Columns.Contains(fc.Correlation.XAxisName))
            {
                fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.MissingIndependentVariables, fc.Correlation.XAxisName);
            }
            if (!_filteredResults.Columns.Contains(fc.Correlation.YAxisName))
            {
                fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.MissingDependentVariable, fc.Correlation.YAxisName);
            }

            if (!_completedNotAllSameNumericColumnList.Contains(fc.Correlation.XAxisName))
            {
                fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.NotAllFullNonSameNumericColumn, fc.Correlation.XAxisName);
            }
            if (!_completedNotAllSameNumericColumnList.Contains(fc.Correlation.YAxisName))
            {
                fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.NotAllFullNonSameNumericColumn, fc.Correlation.YAxisName);
            }
        }

        private void ValidateMultiCurveFitFindingContent(FindingContent fc)
        {
            if (!_completedNotAllSameNumericColumnList.Contains(fc.ColumnName))
            {
                fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.NotAllFullNonSameNumericColumn, fc.ColumnName);
            }
            // Every selected independent column must exist in the filtered table and be in the
            // numeric column list.
            foreach (string name in fc.Correlation.SelectedItemNames)
            {
                if (!_filteredResults.Columns.Contains(name))
                {
                    fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.MissingIndependentVariables, fc.ColumnName);
                }
                if (!_completedNotAllSameNumericColumnList.Contains(name))
                {
                    fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.NotAllFullNonSameNumericColumn, fc.ColumnName);
                }
            }
            // Row count must exceed the number of independents plus two: with three independents,
            // six rows pass and five fail.
            if (_filteredResults.Rows.Count <= (fc.Correlation.SelectedItemNames.Count + 2))
            {
                fc.UpdateValidation.AddError(GlobalDefinitions.UpdateValidationErrorEnum.NotEnoughRowsForMultiCurve, fc.ColumnName);
            }
        }

        private void UpdateFindingContent(Finding finding, FindingContent fc)
        {
            if (fc == null)
            {
                return;
            }

            // Dispatches on the same Method strings as ValidateFindingContent; any other string
            // leaves the content unchanged.
            if (fc.Method == "Data")
            {
                UpdateDataFindingContent(finding, fc);
            }
            else if (fc.Method == "Distribution")
            {
                UpdateDistributionFindingContent(finding, fc);
            }
            else if (fc.Method == "Curve Fit")
            {
                UpdateCurveFitFindingContent(finding, fc);
            }
            else if (fc.Method == "MultiCurve Fit")
            {
                UpdateMultiCurveFitFindingContent(finding, fc);
            }
        }

        private void UpdateDataFindingContent(Finding finding, FindingContent fc)
        {
            if (finding == null || fc == null)
            {
                return;
            }
            // data mean everything would be recomputed
            fc.DistributionDataTable = ApplicationSpace.Workspace.DistributionEngine.GenerateDistributionStatisticsTable(finding.DataGridDataTable, fc.ColumnName);
            // Sub views are keyed by the current main grid view's name, so each grid keeps its own
            // selection for this content.
            string dataGridViewTabName = ApplicationSpace.MainDataGridUserControl.GetDataGridView().Name;
            DataGridViewControl subView = null;
            if (fc.DataGridViewControlDict.ContainsKey(dataGridViewTabName))
            {
                subView = fc.DataGridViewControlDict[dataGridViewTabName];
                subView.SelectedCells.SelectedCellList.Clear();
            }
            else
            {
                subView = new DataGridViewControl();
                subView.Name = ApplicationSpace.MainDataGridUserControl.Name;
            }
            // Selects the single cell where ValidateDataFindingContent found the value, in the
            // copied filtered table's row and column numbering.
            DataGridViewControl.SelectedCellClass s = new DataGridViewControl.SelectedCellClass();
            s.RowIndex = _valueRowIndexInMainGrid;
            s.ColumnIndex = _valueColIndexInMainGrid;
            subView.SelectedCells.SelectedCellList.Add(s);

            // A new sub view is registered only after its selection is filled; an existing one is
            // already in the dictionary.
            if (!fc.DataGridViewControlDict.ContainsKey(dataGridViewTabName))
            {
                fc.DataGridViewControlDict.Add(dataGridViewTabName, subView);
            }
        }

        private void UpdateDistributionFindingContent(Finding finding, FindingContent fc)
        {
            if (finding == null || fc == null)
            {
                return;
            }
            // update finding content dist table
            fc.DistributionDataTable = ApplicationSpace.Workspace.DistributionEngine.GenerateDistributionStatisticsTable(finding.DataGridDataTable, fc.ColumnName);
            // update value - value is based on the Type
            fc.Value = GetStatisticValue(fc.DistributionDataTable, fc.Type);
            // update stdE
            fc.StdEOrStdD = GetStatisticValue(fc.DistributionDataTable, "Standard Deviation");
            // update datagrid
            string curDataGridName = ApplicationSpace.MainDataGridUserControl.GetDataGridView().Name;
            // Unlike the Data case, no sub view is created here; selection is only refreshed when
            // this grid already has one, and it marks row 0 of the value column.
            if (fc.DataGridViewControlDict.ContainsKey(curDataGridName))
            {
                DataGridViewControl subView = fc.DataGridViewControlDict[curDataGridName];
                subView.SelectedCells.SelectedCellList.Clear();
                DataGridViewControl.SelectedCellClass s = new DataGridViewControl.SelectedCellClass();
                s.RowIndex = 0;
                s.ColumnIndex = _valueColIndexInMainGrid;
                subView.SelectedCells.SelectedCellList.Add(s);
            }
        }

        private void UpdateCurveFitFindingContent(Finding finding, FindingContent fc)
        {
            if (finding == null || fc == null)
            {
                return;
            }
            // data mean everything would be recomputed
            var independents = finding.DataGridDataTable.AsEnumerable().Select(row => row.Field<double?>(fc.Correlation.XAxisName)).ToList();
            // Like the X list above, Y values are read per row as nullable doubles, so the two
            // lists stay aligned row by row, with null for empty cells.
            var dependents = finding.DataGridDataTable.AsEnumerable().Select(row => row.Field<double?>(fc.Correlation.YAxisName)).ToList();
            Trendline.TrendLineClass trendLineClass = Trendline.TrendlineEngine.CalculateTrendline(independents, dependents, uint.MaxValue);

            // fc.Type must name a TrendLineType member; Enum.Parse throws otherwise, and the
            // exception is not caught in this class.
            trendLineClass.TrendLineType = (TrendLineType)Enum.Parse(typeof(TrendLineType), fc.Type);
            // The stored value becomes the fitted Y at the content's saved X, so it tracks the new
            // data.
            fc.Value = trendLineClass.SolveForYValue((Double)fc.RegressionEquation.DefineX.Value);
            fc.RSquare = trendLineClass.R2;
            fc.StdEOrStdD = trendLineClass.StandardError;
            fc.Equation.Coefficients.Clear();
            // Coefficients are copied into a new list rather than sharing the trendline's list.
            fc.Equation.Coefficients = new List<double>(trendLineClass.Coefficients);
            fc.Equation.Form = fc.Equation.GenerateEquationForm(trendLineClass);

            fc.DistributionDataTable = ApplicationSpace.Workspace.DistributionEngine.GenerateDistributionStatisticsTable(finding.DataGridDataTable, fc.ColumnName);
            // update datagrid
            UpdateMainDataGridViewControl(finding, fc);
        }

        private void UpdateMultiCurveFitFindingContent(Finding finding, FindingContent fc)
        {
            if (finding == null || fc == null)
            {
                return;
            }
            // data mean everything would be recomputed
            // first to update all relative data
            string dependent = fc.ColumnName;
            // independents is the content's own list, and SelectedItemValues is read in parallel
            // by index below, so it needs at least as many entries.
            List<string> independents = fc.Correlation.SelectedItemNames;
            // Calculate replaces the workspace engine's MLRA, which GetEquationValue, the RSquared
            // and StandardError reads and UpdateEquation below all use, so it must come first.
            ApplicationSpace.Workspace.MultiCurveFitEngine.Calculate(finding.DataGridDataTable, dependent, independents);
            Dictionary<string, double> findingvariables = new Dictionary<string, double>();
            for (int i = 0; i < independents.Count; i++)
            {
                // Dictionary.Add throws on a repeated independent name.
                findingvariables.Add(independents[i], fc.Correlation.SelectedItemValues[i]);
            }
            DataTable independentVariableDataTable = new DataTable();
            independentVariableDataTable.Columns.Add("Name", typeof(string));
            independentVariableDataTable.Columns.Add("Value", typeof(double));
            // Only the Name column matters to GetEquationValue, which takes values from
            // findingvariables; rows follow the order of independents so row k lines up with
            // coefficient position k.
            foreach (string name in independents)
            {
                independentVariableDataTable.Rows.Add(new object[] { name, System.DBNull.Value });
            }
            fc.Value = ApplicationSpace.Workspace.MultiCurveFitEngine.GetEquationValue(findingvariables, independentVariableDataTable);
            fc.RSquare = ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA.RSquared;
            fc.StdEOrStdD = ApplicationSpace.Workspace.MultiCurveFitEngine.MLRA.StandardError;
            // Update Equation
            ApplicationSpace.Workspace.MultiCurveFitEngine.UpdateEquation(fc, dependent, independents);
            // rebuild statistics
            fc.DistributionDataTable = ApplicationSpace.Workspace.DistributionEngine.GenerateDistributionStatisticsTable(finding.DataGridDataTable, dependent);
            UpdateMainDataGridViewControl(finding, fc);
        }

        /// <summary>
        /// Returns null when the table, either column or a matching label is missing, or when the
        /// cell is DBNull. The cell holds a double in the column built by
        /// GenerateDistributionStatisticsTable, or its shown text in a table read back from a
        /// findings workbook; either turns into the number.
        /// </summary>
        public static double? GetStatisticValue(DataTable dt, string statisticsName)
        {
            if (dt == null || string.IsNullOrEmpty(statisticsName))
            {
                return null;
            }
            if (!dt.Columns.Contains("Statistics") || !dt.Columns.Contains("Data"))
            {
                return null;
            }
            // The first row whose label matches exactly, case included, decides the result.
            foreach (DataRow dr in dt.Rows)
            {
                if (dr["Statistics"].ToString() == statisticsName)
                {
                    return dr["Data"] == DBNull.Value ? null : (double?)Convert.ToDouble(dr["Data"]);
                }
            }
            return null;
        }

        private void UpdateMainDataGridViewControl(Finding finding, FindingContent fc)
        {
            // Does nothing when this content has no sub view for the current grid; otherwise every
            // row of the finding's table is selected in the value column found during validation.
            string curDataGridName = ApplicationSpace.MainDataGridUserControl.GetDataGridView().Name;
            if (fc.DataGridViewControlDict.ContainsKey(curDataGridName))
            {
                DataGridViewControl subView = fc.DataGridViewControlDict[curDataGridName];
                subView.SelectedCells.SelectedCellList.Clear();
                for (int i = 0; i < finding.DataGridDataTable.Rows.Count; i++)
                {
                    DataGridViewControl.SelectedCellClass s = new DataGridViewControl.SelectedCellClass();
                    s.RowIndex = i;
                    s.ColumnIndex = _valueColIndexInMainGrid;
                    subView.SelectedCells.SelectedCellList.Add(s);
                }
            }
        }
    }
}
