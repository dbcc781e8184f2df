/*
 * Turns the imported report sheets into a live cost workbook. For each main-data row it writes
 * spreadsheet formulas that chain hours through direct, fringe, overhead, overtime, material
 * burden, subtotal, G&A, cost of money, fee and total cost, pointing at rate cells on the direct
 * rates and burden rates sheets. It then writes mapping-sheet formulas that apportion a resource's
 * summed hours and cost by percentage assigned, and applies formatting to all sheets. Rate cell
 * addresses come from lookup dictionaries on `_reportDataSource`. `CreateDirectRatesDataTable`
 * fills `DirectRatesDict`, which the direct cost formulas read.
 */
using CommonUtilities;

namespace TrueBOE
{
	using Newtonsoft.Json.Linq;
	using SpreadsheetGear;
	using System;
	using System.Collections.Generic;
	using System.Data;
	using System.Globalization;
	using System.Linq;
	using TrueBOE.Model;

	public partial class DataEngine
	{
		#region bottomup

		/// <summary>
		/// Fills the main data sheet row by row, with row 0 as the header. For each row it visits
		/// every column and picks a formula by header text. Formulas name cells as column letter
		/// plus `rowForFormula`, the 1-based row number. Returns quietly if any of the three
		/// primary sheets is missing.
		/// </summary>
		private void AddFormulaInMainDataWorksheet()
		{
			var directRatesWorksheet = this._reportDataSource.GetWorksheet(NameDefinition.WorksheetDirectRates);
			var burdenWorksheet = this._reportDataSource.GetWorksheet(NameDefinition.WorksheetBurdenRates);

			var mainDataWorksheet = this._reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
			if (directRatesWorksheet == null || burdenWorksheet == null || mainDataWorksheet == null)
				return;

			// `Index` is the 0-based column position used with `range[row, col]`; `Name` is the
			// column letter used inside formula text.
			int resourceCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.Resource].Index;
			int resourceDefinitionNameCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.ResourceDefinitionName].Index;
			int resourceIdCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.ResourceID].Index;
			int periodCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.Period].Index;
			int resourceTypeCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.ResourceType].Index;
			_ = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.BurdenPool].Index;
			// These stay -1 unless the configuration has CER columns, and every read of them sits
			// behind the same `HasCERColumns` check.
			int equationCol = -1, inputNameCol = -1;
			if (this._reportConfiguration.HasCERColumns())
			{
				equationCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.Equation].Index;
				inputNameCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.InputName].Index;
			}

			IRange range = mainDataWorksheet.UsedRange;
			// `rowForFormula = row + 1` equals the worksheet row number only while the used range
			// starts on the first sheet row.
			for (int row = 1; row < range.RowCount; row++)
			{
				string resource = range[row, resourceCol].Value.ToString();
				string resourceDefinitionName = range[row, resourceDefinitionNameCol].Value.ToString();
				string resourceId = range[row, resourceIdCol].Value.ToString();
				// The period cell holds an OLE Automation date serial. The formatted string must
				// match the period column names built in `CreateDirectRatesDataTable`, since it is
				// half of the direct rate key. The year is the last part of every burden rate key.
				string period = DateTime.FromOADate((double)range[row, periodCol].Value).ToString(Global.DateTimeFormat);
				int periodYear = DateTime.FromOADate((double)range[row, periodCol].Value).Year;
				string hoursColumnName = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.Hours].Name;

				// An unrecognised type text is reported through `HandleError`.
				Global.ResourceType resourceType = Global.GetResourceType(range[row, resourceTypeCol].Text);
				if (resourceType == Global.ResourceType.Unknown)
					this.HandleError($"invalid {NameDefinition.ResourceType}: {resourceType}");

				string equation = string.Empty;
				if (this._reportConfiguration.HasCERColumns())
				{
					equation = range[row, equationCol].Text;
				}

				string newCalcHoursFormula = string.Empty;
				int hoursCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.Hours].Index;
				int rowForFormula = row + 1;
				// Only labor rows with a non-empty equation get a CER formula. For example, "y =
				// 2.5*x" splits into lhs "y" and rhs "2.5*x". If the text does not split into
				// exactly two parts, or the row is not labor, the equation stays non-empty but
				// `newCalcHoursFormula` stays empty. Calculated Hours then gets an empty formula.
				if (this._reportConfiguration.HasCERColumns() && resourceType == Global.ResourceType.Labor && equation != string.Empty)
				{
					string[] equalSeparator = new string[] { "=" };
					string[] formulaTokens = equation.Split(equalSeparator, StringSplitOptions.RemoveEmptyEntries);
					if (formulaTokens.Count() == 2)
					{
						string lhs = formulaTokens[0].Trim();
						string rhs = formulaTokens[1].Trim();
						string inputName = range[row, inputNameCol].Text;
						if (rhs.Length > 0)
						{
							// The displayed equation swaps every "y" in the lhs for the bracketed
							// resource and every "x" in the rhs for the bracketed input name. For
							// example, "[Engineer]=2.5*[Widgets]".
							equation = lhs.Replace("y", "[" + resource + "]") + "=" + rhs.Replace("x", "[" + inputName + "]");
						}
						else
						{
							equation = string.Empty;
						}

						// (y/sum(SUM(hoursListInSameRange))) * hours
						double hoursSum = 0;
						// `RowAddressToSumRangeDict` maps a 1-based row number to the first and
						// last 1-based rows of its group. Subtracting 1 turns them into used-range
						// indexes for summing the group's hours.
						int firstRowIndex = this._reportDataSource.RowAddressToSumRangeDict[rowForFormula].Item1;
						int lastRowIndex = this._reportDataSource.RowAddressToSumRangeDict[rowForFormula].Item2;
						for (int hoursRow = firstRowIndex - 1; hoursRow <= lastRowIndex - 1; hoursRow++)
						{
							object obj = range[hoursRow, hoursCol].Value;
							if (obj != null && double.TryParse(obj.ToString(), out double hoursValue))
								hoursSum += hoursValue;
						}

						// A zero group total gives no formula, so the sheet never divides by a
						// zero SUM.
						if (hoursSum == 0)
						{
							newCalcHoursFormula = string.Empty;
						}
						else
						{
							// Example: hours column H, group rows 2 to 4, input value column K,
							// row 3, rhs "2.5*x". This gives "=(2.5*K3)*(H3/SUM(H2:H4))". The CER
							// result is spread over the group in proportion to each row's hours.
							// Group separators are stripped first, so "1,000*x" becomes "1000*x"
							// under a comma-grouping culture.
							string hoursSumFormula = $"SUM({hoursColumnName}{firstRowIndex}:{hoursColumnName}{lastRowIndex})";
							string replacedEquationWithRowNum = rhs.Replace(CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator, string.Empty).Replace("x", $"{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.InputValue].Name}{rowForFormula}");
							newCalcHoursFormula = $"=({replacedEquationWithRowNum})*({hoursColumnName}{rowForFormula}/{hoursSumFormula})";
						}
					}
				}

				// Decides which hours column FTE and labor direct cost read: plain Hours, or
				// Calculated Hours whenever a CER equation text is present.
				string calculatedHoursCol = NameDefinition.Hours;
				if (this._reportConfiguration.HasCERColumns() && equation != string.Empty)
				{
					calculatedHoursCol = NameDefinition.CalculatedHours;
				}

				// Headers not matched below are left untouched. Cells reference each other by
				// address, so the order columns are visited does not change the results.
				for (int col = 0; col < range.ColumnCount; col++)
				{
					string headerCellText = range[0, col].Text;
					if (headerCellText == NameDefinition.Equation)
					{
						range[row, col].Value = equation;
					}
					else if (headerCellText == NameDefinition.CalculatedHours)
					{
						if (calculatedHoursCol == NameDefinition.CalculatedHours)
						{
							range[row, col].Formula = newCalcHoursFormula ?? "";
						}
						else
						{
							// Without an equation, Calculated Hours just mirrors Hours, for
							// example "=H5".
							range[row, col].Formula = $"={hoursColumnName}{rowForFormula}";
						}
					}
					else if (headerCellText == NameDefinition.FTE)
					{
						range[row, col].Formula = $"={this._reportDataSource.MainDataColumnAddressDict[calculatedHoursCol].Name}{rowForFormula}/{Global.FTEConstant}";
					}
					else if (headerCellText == NameDefinition.DirectCost)
					{
						// Labor direct cost is hours times the monthly rate cell looked up by
						// resource ID and formatted period. Other types copy the Cost column.
						if (resourceType == Global.ResourceType.Labor)
						{
							var directRatesKey = new Tuple<string, string>(resourceId, period);
							string directRateAddress = this._reportDataSource.DirectRatesDict[directRatesKey];
							range[row, col].Formula = $"={this._reportDataSource.MainDataColumnAddressDict[calculatedHoursCol].Name}{rowForFormula}*'{NameDefinition.WorksheetDirectRates}'!{directRateAddress}";
						}
						else
						{
							range[row, col].Formula = $"={this._reportDataSource.MainDataColumnAddressDict[NameDefinition.Cost].Name}{rowForFormula}";
						}
					}
					else if (headerCellText == NameDefinition.FringeCost)
					{
						// Burden keys are resource ID, definition name, burden kind and year, so
						// burden rates change yearly rather than monthly. Non-labor rows get no
						// fringe, overhead or overtime formula.
						if (resourceType == Global.ResourceType.Labor)
						{
							var burdenRatesKey = new Tuple<string, string, string, int>(resourceId, resourceDefinitionName, NameDefinition.Fringe, periodYear);
							string burdenRateAddress = this._reportDataSource.BurdenRatesDict[burdenRatesKey];
							string directCostAddress = $"{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.DirectCost].Name}{rowForFormula}";

							// direct * number
							range[row, col].Formula = "=" + directCostAddress + "*'" + NameDefinition.WorksheetBurdenRates + "'!" + burdenRateAddress;
						}
					}
					else if (headerCellText == NameDefinition.OverheadCost)
					{
						if (resourceType == Global.ResourceType.Labor)
						{
							var burdenRatesKey = new Tuple<string, string, string, int>(resourceId, resourceDefinitionName, NameDefinition.Overhead, periodYear);
							string burdenRateAddress = this._reportDataSource.BurdenRatesDict[burdenRatesKey];
							string directCostAddress = $"{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.DirectCost].Name}{rowForFormula}";
							string fringeCostAddress = $"{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.FringeCost].Name}{rowForFormula}";

							// Overhead compounds on direct plus fringe. For example, direct 100
							// and fringe 30 at rate 0.5 gives 65.
							range[row, col].Formula = "=(" + directCostAddress + "+" + fringeCostAddress + ")*'" + NameDefinition.WorksheetBurdenRates + "'!" + burdenRateAddress;
						}
					}
					else if (headerCellText == NameDefinition.OvertimeCost)
					{
						if (resourceType == Global.ResourceType.Labor)
						{
							var burdenRatesKey = new Tuple<string, string, string, int>(resourceId, resourceDefinitionName, NameDefinition.Overtime, periodYear);
							string burdenRateAddress = this._reportDataSource.BurdenRatesDict[burdenRatesKey];
							string directCostAddress = $"{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.DirectCost].Name}{rowForFormula}";
							string fringeCostAddress = $"{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.FringeCost].Name}{rowForFormula}";
							string overheadCostAddress = $"{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.OverheadCost].Name}{rowForFormula}";

							// Overtime compounds on direct plus fringe plus overhead.
							range[row, col].Formula = "=(" + directCostAddress + "+" + fringeCostAddress + "+" + overheadCostAddress + ")*'" + NameDefinition.WorksheetBurdenRates + "'!" + burdenRateAddress;
						}
					}
					else if (headerCellText == NameDefinition.MaterialBurdenCost)
					{
						// Only material rows get a material burden, charged on direct cost alone.
						if (resourceType == Global.ResourceType.Material)
						{
							var burdenRatesKey = new Tuple<string, string, string, int>(resourceId, resourceDefinitionName, NameDefinition.MaterialBurden, periodYear);
							string burdenRateAddress = this._reportDataSource.BurdenRatesDict[burdenRatesKey];
							string directCostAddress = $"{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.DirectCost].Name}{rowForFormula}";

							range[row, col].Formula = "=" + directCostAddress + "*'" + NameDefinition.WorksheetBurdenRates + "'!" + burdenRateAddress;
						}
					}
					else if (headerCellText == NameDefinition.SubtotalCost)
					{
						// The subtotal's parts depend on type. Types other than labor, material
						// and other cost get no subtotal formula.
						if (resourceType == Global.ResourceType.Labor)
						{
							range[row, col].Formula = $"={this._reportDataSource.MainDataColumnAddressDict[NameDefinition.DirectCost].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.FringeCost].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.OverheadCost].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.OvertimeCost].Name}{rowForFormula}";
						}
						else if (resourceType == Global.ResourceType.Material)
						{
							range[row, col].Formula = $"={this._reportDataSource.MainDataColumnAddressDict[NameDefinition.DirectCost].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.MaterialBurdenCost].Name}{rowForFormula}";
						}
						else if (resourceType == Global.ResourceType.OtherCost)
						{
							range[row, col].Formula = $"={this._reportDataSource.MainDataColumnAddressDict[NameDefinition.DirectCost].Name}{rowForFormula}";
						}
					}
					else if (headerCellText == NameDefinition.GA)
					{
						// G&A applies to every row type and is charged on the subtotal.
						var burdenRatesKey = new Tuple<string, string, string, int>(resourceId, resourceDefinitionName, NameDefinition.GeneralAndAdministrative, periodYear);
						string burdenRateAddress = this._reportDataSource.BurdenRatesDict[burdenRatesKey];

						range[row, col].Formula = $"={this._reportDataSource.MainDataColumnAddressDict[NameDefinition.SubtotalCost].Name}{rowForFormula}*'{NameDefinition.WorksheetBurdenRates}'!{burdenRateAddress}";
					}
					else if (headerCellText == NameDefinition.COM)
					{
						// Cost of money and fee are each charged on subtotal plus G&A, not on each
						// other.
						var burdenRatesKey = new Tuple<string, string, string, int>(resourceId, resourceDefinitionName, NameDefinition.CostOfMoney, periodYear);
						string burdenRateAddress = this._reportDataSource.BurdenRatesDict[burdenRatesKey];

						range[row, col].Formula = $"=({this._reportDataSource.MainDataColumnAddressDict[NameDefinition.SubtotalCost].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.GA].Name}{rowForFormula})*'{NameDefinition.WorksheetBurdenRates}'!{burdenRateAddress}";
					}
					else if (headerCellText == NameDefinition.FeeOrProfit)
					{
						var burdenRatesKey = new Tuple<string, string, string, int>(resourceId, resourceDefinitionName, NameDefinition.FeeOrProfit, periodYear);
						string burdenRateAddress = this._reportDataSource.BurdenRatesDict[burdenRatesKey];

						range[row, col].Formula = $"=({this._reportDataSource.MainDataColumnAddressDict[NameDefinition.SubtotalCost].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.GA].Name}{rowForFormula})*'{NameDefinition.WorksheetBurdenRates}'!{burdenRateAddress}";
					}
					else if (headerCellText == NameDefinition.TotalCost)
					{
						// Worked example: subtotal 195, G&A rate 0.1 gives 19.5, COM 0.01 gives
						// 2.145, fee 0.08 gives 17.16, total 233.805.
						range[row, col].Formula = $"={this._reportDataSource.MainDataColumnAddressDict[NameDefinition.SubtotalCost].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.GA].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.COM].Name}{rowForFormula}+{this._reportDataSource.MainDataColumnAddressDict[NameDefinition.FeeOrProfit].Name}{rowForFormula}";
					}
				}
			}

			//update total cost for each activity
			this.CalculateTotalCostForEachActivity();
		}

		/// <summary>
		/// Finds the one row whose resource-input field equals `worksheetResourceInput`;
		/// `SingleOrDefault` throws if several match. Its position in `BurdenRatesDataTable` plus 1
		/// skips the header row to give the sheet row. This only lines up when `burdentRateRows`
		/// comes from that same table.
		/// </summary>
		private IRange GetBurdentRateCell(IWorksheet worksheet, EnumerableRowCollection<DataRow> burdentRateRows, string worksheetResourceInput, int burdenRatesColIndex)
		{
			var overtimeRow = burdentRateRows.SingleOrDefault(r => r.Field<string>(NameDefinition.WorksheetResourceInput).ToString() == worksheetResourceInput);
			if (overtimeRow == null)
			{
				this.HandleError($"can't find \"{NameDefinition.Overtime}\" in {NameDefinition.WorksheetBurdenRates} table!");
			}

			int rowIndex = this._reportDataSource.BurdenRatesDataTable.Rows.IndexOf(overtimeRow);
			return worksheet.Cells[rowIndex + 1, burdenRatesColIndex];
		}

		/// <summary>
		/// Evaluates a SUM over each activity's start-to-end rows in the Total Cost column and
		/// stores the result on its `StartEndRow`. It reads the formulas just written, so it must
		/// run after they are in place.
		/// </summary>
		private void CalculateTotalCostForEachActivity()
		{
			var mainDataWorksheet = this._reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
			string totalCostColumnName = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.TotalCost].Name;
			foreach (var item in this._reportDataSource.ActivityIdToRowIndexesDict)
			{
				Global.StartEndRow startEndRow = item.Value;
				string sumTotalCostFormula = $"SUM({totalCostColumnName}{startEndRow.StartRow}:{totalCostColumnName}{startEndRow.EndRow})";

				startEndRow.TotalCost = Convert.ToDouble(mainDataWorksheet.EvaluateValue(sumTotalCostFormula));
			}
		}

		/// <summary>
		/// For each mapping row, writes the item ID as text, resolves the resource ID to its
		/// main-data row, and builds SUM formulas over that resource's row group. Labor and Cost
		/// are percentage assigned times those sums. The Resource ID column must come before
		/// Activity ID, Labor and Cost in the header. Otherwise those columns use the previous
		/// column loop's state of -1 and empty formulas.
		/// </summary>
		private void AddFormulaInResourceMappingDataWorksheet()
		{
			var mappingWorksheet = this._reportDataSource.GetWorksheet(this._reportDataSource.ResourceMappingWorksheetName);
			if (mappingWorksheet == null)
				return;

			var mainDataWorksheet = this._reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
			if (mainDataWorksheet == null)
				return;

			// The hours column comes from configuration, so it can differ from the plain Hours
			// column used for formulas in the main data sheet.
			string hoursName = this._reportConfiguration.GetHoursColumnName();
			int resourceIdCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.ResourceID].Index;
			int activityIdCol = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.ActivityID].Index;
			int hoursCol = this._reportDataSource.MainDataColumnAddressDict[hoursName].Index;

			string hoursColumnName = this._reportDataSource.MainDataColumnAddressDict[hoursName].Name;
			string totalCostColumnName = this._reportDataSource.MainDataColumnAddressDict[NameDefinition.TotalCost].Name;

			string percentAssignedColumnName = this._reportDataSource.ResourceMappingDataColumnAddressDict[NameDefinition.PercentageAssigned].Name;
			int resourceIdRowAddress = -1, resourceSumRangeStart = -1, resourceSumRangeEnd = -1;
			string hoursSumFormula = "", totalCostSumFormula = "";

			IRange range = mappingWorksheet.UsedRange;
			for (int row = 1; row < range.RowCount; row++)
			{
				// Reset per row so one row's resource never leaks into the next row's formulas.
				resourceIdRowAddress = -1;
				resourceSumRangeStart = -1;
				resourceSumRangeEnd = -1;
				hoursSumFormula = "";
				totalCostSumFormula = "";

				int rowForFormula = row + 1; // start from row 1
				for (int col = 0; col < range.ColumnCount; col++)
				{
					string headerCellText = range[0, col].Text;
					if (headerCellText == NameDefinition.MappingItemID)
					{
						range[row, col].NumberFormat = Global.TextFormat;
						// The data table has no header row, hence `row - 1`. The same column index
						// is assumed in the table and on the sheet.
						range[row, col].Value = this._reportDataSource.ResourceMappingDataTable.Rows[row - 1][col].ToString();
					}
					else if (headerCellText == NameDefinition.ResourceID)
					{
						range[row, col].NumberFormat = Global.TextFormat;

						object resourceValue = range[row, col].Value;
						// An empty resource ID stops the column loop, leaving the rest of that
						// row's cells as they were.
						if (resourceValue == null)
							break;

						// `ResourceIdToRowAddressDict` gives a 1-based main-data row; minus 1
						// indexes the used range. The cell is rewritten with the ID as it appears
						// in main data.
						resourceIdRowAddress = this._reportDataSource.ResourceIdToRowAddressDict[resourceValue.ToString()];
						resourceSumRangeStart = this._reportDataSource.RowAddressToSumRangeDict[resourceIdRowAddress].Item1;
						resourceSumRangeEnd = this._reportDataSource.RowAddressToSumRangeDict[resourceIdRowAddress].Item2;
						hoursSumFormula = $"SUM('{NameDefinition.WorksheetMainData}'!{hoursColumnName}{resourceSumRangeStart}:{hoursColumnName}{resourceSumRangeEnd})";
						totalCostSumFormula = $"SUM('{NameDefinition.WorksheetMainData}'!{totalCostColumnName}{resourceSumRangeStart}:{totalCostColumnName}{resourceSumRangeEnd})";
						range[row, col].Value = mainDataWorksheet.UsedRange[resourceIdRowAddress - 1, resourceIdCol].Value.ToString();
					}
					else if (headerCellText == NameDefinition.ActivityID)
					{
						range[row, col].NumberFormat = Global.TextFormat;
						if (range[row, col].Value == null)
							break;

						// The activity is read from the main-data row found for this row's
						// resource ID, not from the mapping cell's own value.
						string activityIdValue = mainDataWorksheet.UsedRange[resourceIdRowAddress - 1, activityIdCol].Value.ToString();
						range[row, col].Value = activityIdValue;
					}
					else if (headerCellText == NameDefinition.Labor)
					{
						// Example: percentage column D, row 3, hours H, group rows 2 to 4 gives
						// "=(D3 * SUM('<main data sheet>'!H2:H4))".
						range[row, col].Formula = $"=({percentAssignedColumnName}{rowForFormula} * {hoursSumFormula})";
					}
					else if (headerCellText == NameDefinition.Cost)
					{
						range[row, col].Formula = $"=({percentAssignedColumnName}{rowForFormula} * {totalCostSumFormula})";
					}
				}
			}
		}

		/// <summary>
		/// Each formatter below handles a missing sheet itself; the direct rates one does nothing.
		/// </summary>
		private void FormatPrimaryWorksheets()
		{
			var directRatesWorksheet = this._reportDataSource.GetWorksheet(NameDefinition.WorksheetDirectRates);
			this.FormatDirectRatesWorksheet(directRatesWorksheet);

			var burdenWorksheet = this._reportDataSource.GetWorksheet(NameDefinition.WorksheetBurdenRates);
			this.FormatBurdentRatesWorksheet(burdenWorksheet);

			var mainDataWorksheet = this._reportDataSource.GetWorksheet(NameDefinition.WorksheetMainData);
			this.FormatMainDataWorksheet(mainDataWorksheet);
		}

		/// <summary>
		/// Left-aligns the ID column and indents each item by its dot count, for example "1.2.3"
		/// gives level 2, capped at 15. When mapping is configured it rebuilds `FirstLevelItems`
		/// from dot-free IDs. The `ContainsKey` check keeps the first name seen for a repeated ID.
		/// An empty ID cell counts as level 0 with key "".
		/// </summary>
		private void FormatMappingDataWorksheet(string mappingWorksheetName)
		{
			var worksheet = this._reportDataSource.GetWorksheet(mappingWorksheetName);
			if (worksheet == null)
				return;

			if (this._reportConfiguration.UserConfiguration.HasMapping())
			{
				this._reportDataSource.FirstLevelItems.Clear();
			}

			var idColumn = this._reportDataSource.ResourceMappingDataColumnAddressDict[NameDefinition.MappingItemID];
			var nameColumn = this._reportDataSource.ResourceMappingDataColumnAddressDict[NameDefinition.MappingItemName];
			if (idColumn != null)
			{
				// set align
				worksheet.Range[1, idColumn.Index, worksheet.UsedRange.RowCount - 1, idColumn.Index].HorizontalAlignment = HAlign.Left;

				// set indent level
				for (int row = 1; row < worksheet.UsedRange.RowCount; row++)
				{
					string itemIdValue = string.Empty;
					string itemNameValue = string.Empty;
					IRange itemIdCell = worksheet.Range[row, idColumn.Index];
					if (itemIdCell.Value != null) itemIdValue = itemIdCell.Value.ToString();
					IRange itemNameCell = worksheet.Range[row, nameColumn.Index];
					if (itemNameCell.Value != null) itemNameValue = itemNameCell.Value.ToString();

					int indentLevel = itemIdValue.Split('.').Count() - 1;
					itemIdCell.IndentLevel = indentLevel > 15 ? 15 : indentLevel;

					// save 1st level item
					if (indentLevel == 0 && this._reportConfiguration.UserConfiguration.HasMapping() && !this._reportDataSource.FirstLevelItems.ContainsKey(itemIdValue))
					{
						this._reportDataSource.FirstLevelItems.Add(itemIdValue, itemNameValue);
					}
				}
			}

			var percentageColumn = this._reportDataSource.ResourceMappingDataColumnAddressDict[NameDefinition.PercentageAssigned];
			if (percentageColumn != null)
			{
				// Data rows only: row 1 through the last used row of the percentage column.
				Worksheet.SetRangeFormat(worksheet, 1, percentageColumn.Index, worksheet.UsedRange.RowCount - 1, percentageColumn.Index, Global.PercentageFormat);
			}

			Worksheet.FormatWorksheet(worksheet, hasPinColumn: false, hasCommentColumn: false, hasHiddenColumn: false, hasIndentation: true);
		}

		/// <summary>
		/// Turns off text wrapping on every sheet except the three primary ones.
		/// </summary>
		private void FormatNonPrimaryWorksheets()
		{
			var worksheets = this._reportDataSource.Workbook.Worksheets;
			foreach (IWorksheet worksheet in worksheets)
			{
				if (this.IsPrimaryWorksheet(worksheet.Name))
				{
					continue;
				}

				worksheet.UsedRange.WrapText = false;
			}
		}

		private void FormatDirectRatesWorksheet(IWorksheet worksheet)
		{
		}

		private void FormatBurdentRatesWorksheet(IWorksheet worksheet)
		{
			if (worksheet == null)
				return;

			Worksheet.FormatWorksheet(worksheet, hasPinColumn: false, hasCommentColumn: true, hasHiddenColumn: true, hasIndentation: true);
		}

		private void FormatMainDataWorksheet(IWorksheet worksheet)
		{
			if (worksheet == null)
				return;

			Worksheet.FormatWorksheet(worksheet, hasPinColumn: false, hasCommentColumn: true, hasHiddenColumn: true, hasIndentation: false);
		}
		#endregion bottomup

		#region common
		/// <summary>
		/// Primary means the direct rates, burden rates and main data sheets, the ones
		/// `FormatPrimaryWorksheets` handles.
		/// </summary>
		private bool IsPrimaryWorksheet(string worksheetName)
		{
			if (worksheetName == NameDefinition.WorksheetDirectRates ||
				worksheetName == NameDefinition.WorksheetBurdenRates ||
				worksheetName == NameDefinition.WorksheetMainData)
			{
				return true;
			}

			return false;
		}

		/// <summary>
		/// Selects the named sheet, reporting a missing worksheet collection or sheet through
		/// `HandleError`.
		/// </summary>
		private void SetActiveWorksheet(string worksheetName)
		{
			if (this._reportDataSource.Workbook.Worksheets == null)
			{
				this.HandleError("Missing Worksheets!");
			}

			var worksheet = this._reportDataSource.GetWorksheet(worksheetName);
			if (worksheet == null)
			{
				this.HandleError($"Missing Worksheet \"{worksheetName}\"!");
			}

			worksheet.Select();
		}

		/// <summary>
		/// Expects a one-row, one-column table whose cell holds a JSON object with a rates array
		/// plus start and end year and month. Anything else returns with the existing table and
		/// dictionary unchanged. Builds the direct rates table with three text columns and one rate
		/// column per month. It then maps each resource ID and period name to the rate's cell
		/// address.
		/// </summary>
		private void CreateDirectRatesDataTable(DataTable directRatesJsonTable)
		{
			// check json array
			if (directRatesJsonTable == null || directRatesJsonTable.Rows.Count != 1 || directRatesJsonTable.Columns.Count != 1)
				return;

			var jsonDirectRates = JObject.Parse(directRatesJsonTable.Rows[0][0].ToString());
			if (!jsonDirectRates.ContainsKey(NameDefinition.JsonDirectRates))
				return;

			// Cleared before rebuilding, so earlier entries never survive a reload.
			this._reportDataSource.DirectRatesDict.Clear();
			this._reportDataSource.DirectRatesDataTable = new DataTable();
			this._reportDataSource.DirectRatesDataTable.TableName = NameDefinition.WorksheetDirectRates;
			this._reportDataSource.DirectRatesDataTable.Columns.Add(NameDefinition.ResourceID, typeof(string));
			this._reportDataSource.DirectRatesDataTable.Columns.Add(NameDefinition.ResourceName, typeof(string));
			this._reportDataSource.DirectRatesDataTable.Columns.Add(NameDefinition.DistributionType, typeof(string));

			// prepare columns
			int resourceIdColumn = 4;
			int rateRowStart = 2;
			JArray jsonDirectRatesArray = (JArray)jsonDirectRates[NameDefinition.JsonDirectRates];
			int startYear = jsonDirectRates[NameDefinition.JsonStartPeriodYear].ToObject<int>();
			int startMonth = jsonDirectRates[NameDefinition.JsonStartPeriodMonth].ToObject<int>();
			int endYear = jsonDirectRates[NameDefinition.JsonEndPeriodYear].ToObject<int>();
			int endMonth = jsonDirectRates[NameDefinition.JsonEndPeriodMonth].ToObject<int>();
			var startDate = new DateTime(startYear, startMonth, 1);
			var endDate = new DateTime(endYear, endMonth, 1);
			// Inclusive of both ends, one month apart on day 1. For example, January to March adds
			// three columns.
			for (var date = startDate; date <= endDate; date = date.AddMonths(1))
			{
				this._reportDataSource.DirectRatesDataTable.Columns.Add(date.ToString(Global.DateTimeFormat), typeof(double));
			}

			// With three fixed columns and N months the column count is 3 + N. If
			// `GetMonthDifference` returns the months between the dates (N - 1), this yields 3,
			// the first rate column.
			int startColumnNumberIndex = this._reportDataSource.DirectRatesDataTable.Columns.Count - Global.GetMonthDifference(startDate, endDate) - 1;

			foreach (JToken token in jsonDirectRatesArray)
			{
				// require fields
				string jsonResourceId = token[NameDefinition.JsonResourceId].ToString();
				string jsonResourceName = token[NameDefinition.JsonResourceName].ToString();
				string jsonDistributionType = token[NameDefinition.JsonDistributionType].ToString();
				DateTime jsonStartPeriod = token[NameDefinition.JsonStartPeriod].ToObject<DateTime>();
				// Shifts a resource whose rates start later. For example, a start two months after
				// the table start writes its first rate into the third month column.
				int columnIndexDifference = Global.GetMonthDifference(startDate, jsonStartPeriod);
				List<double> jsonRates = token[NameDefinition.JsonRates].Values<double>().ToList();

				// create each row
				DataRow row = this._reportDataSource.DirectRatesDataTable.NewRow();
				row[NameDefinition.ResourceID] = jsonResourceId;
				row[NameDefinition.ResourceName] = jsonResourceName;
				row[NameDefinition.DistributionType] = jsonDistributionType;
				for (int i = 0; i < jsonRates.Count; i++)
				{
					row[i + startColumnNumberIndex + columnIndexDifference] = jsonRates[i];
				}

				this._reportDataSource.DirectRatesDataTable.Rows.Add(row);
			}

			// create map: resource + period -> address
			List<string> periodList = new List<string>();
			for (int i = 0; i < this._reportDataSource.DirectRatesDataTable.Columns.Count; i++)
			{
				var col = this._reportDataSource.DirectRatesDataTable.Columns[i];
				if (col.ColumnName != NameDefinition.ResourceID &&
					col.ColumnName != NameDefinition.ResourceName &&
					col.ColumnName != NameDefinition.DistributionType)
				{
					periodList.Add(col.ColumnName);
				}
			}

			for (int i = 0; i < this._reportDataSource.DirectRatesDataTable.Rows.Count; i++)
			{
				string resourceId = this._reportDataSource.DirectRatesDataTable.Rows[i][NameDefinition.ResourceID].ToString();
				for (int j = 0; j < periodList.Count; j++)
				{
					var key = new Tuple<string, string>(resourceId, periodList[j]);
					string address = CommonUtilities.Worksheet.GetExcelAddress(i + rateRowStart, j + resourceIdColumn);
					this._reportDataSource.DirectRatesDict.Add(key, address);
				}
			}
		}

		#endregion common
	}
}
