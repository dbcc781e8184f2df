using System;
using System.Collections.Generic;
using System.Linq;
using TruePlanningXLBrain;
using TruePlanningXLDomain;

namespace TruePlanningXLVM.ViewModels
{
    /// <summary>
    /// How to go on with a project that has unsaved changes; the dialog sets userSelectedAction to
    /// one of the four texts.
    /// </summary>
    public class DirtyProjectHandlerViewModel
    {
        public DirtyProjectHandlerViewModel(string saveStr, string saveAsStr, string ignoreStr, string cancelStr, bool displaySaveAs)
        {
            SaveStr = saveStr;
            SaveAsStr = saveAsStr;
            IgnoreStr = ignoreStr;
            CancelStr = cancelStr;
            DisplaySaveAs = displaySaveAs;
            userSelectedAction = cancelStr;
        }

        public string SaveStr { get; }
        public string SaveAsStr { get; }
        public string IgnoreStr { get; }
        public string CancelStr { get; }
        public bool DisplaySaveAs { get; }
        public string userSelectedAction;
    }

    /// <summary>
    /// Whether to calculate sheets changed since the last calculation; Calculate stays false unless
    /// the dialog answers with CalcStr.
    /// </summary>
    public class DirtyExcelHandlerViewModel
    {
        public DirtyExcelHandlerViewModel(string defaultAction)
        {
            DefaultAction = defaultAction;
        }

        public string DefaultAction { get; }
        public string CalcStr { get; set; }
        public string IgnoreStr { get; set; }
        public bool Calculate { get; set; }
    }

    public class HelpFormViewModel
    {
    }

    /// <summary>
    /// Country, escalation set and year of a new project, chosen from the project's lists or from
    /// the escalation sets of the workbook's Escalations sheet.
    /// </summary>
    public class CreateProjectInfoViewModel
    {
        public string CountryName { get; set; }
        public string EscName { get; set; }
        public List<string> Countries { get; set; }
        public List<string> Escalations { get; set; }
        public List<string> PPPYears { get; set; }
        public List<string> ImportedEscalationNames { get; set; }
        public Dictionary<string, string> ImportedCountryDictionary { get; set; }
        public Dictionary<string, string> ImportedYearDictionary { get; set; }
        public string SelectedCountryName { get; set; }
        public string SelectedEscalName { get; set; }
        public string SelectedPPPYear { get; set; }
        public bool isMetricDefault { get; set; }
        /// <summary>True for a global escalation set of the project, false for one of the sheet's.</summary>
        public bool ExistingGlobalEscal { get; set; } = true;
        public bool IsCanceled { get; set; } = true;
    }

    /// <summary>
    /// The values a lookup calculator input can take: Item1 to Item5 name the lookup, Values are
    /// the choices shown.
    /// </summary>
    public class LookupCalcValViewModel
    {
        public string CalcName { get; private set; }
        public string InputName { get; private set; }
        public string CurrentValue { get; private set; }
        public string LookupName { get; private set; }
        public string Description { get; private set; }
        public List<string> Values { get; private set; }
        public string SelectedVal { get; private set; }
        public bool IsCancled { get; private set; } = true;

        public void SetData(string calcName, string inputName, string currentValue, string lookupName, string description, List<string> values)
        {
            CalcName = calcName;
            InputName = inputName;
            CurrentValue = currentValue;
            LookupName = lookupName;
            Description = description;
            Values = values;
        }

        public void InputSelected(string value)
        {
            SelectedVal = value;
        }

        public void IsCanceled(bool canceled)
        {
            IsCancled = canceled;
        }
    }

    /// <summary>
    /// The calibration settings of the preferences, edited by the setup dialog or set by an
    /// automation caller.
    /// </summary>
    public class CalibSetupViewModel
    {
        private readonly IBrain myBrain;

        public CalibSetupViewModel(Preferences prefs, IBrain brain)
        {
            myBrain = brain;
            CalibCO_A = prefs.CalibrationCO_A;
            CalibCO_B = prefs.CalibrationCO_B;
            CalibCO_Metric = prefs.CalibrationCO_Metric;
            CalibInputA = prefs.CalibrationInput_A;
            CalibInputB = prefs.CalibrationInput_B;
            CalibMetric = prefs.CalibrationMetric;
            CalibTolerance = prefs.CalibrationTolerance;
            CalibMaxTries = prefs.CalibrationMaxTries;
            DoubleCalibCLicked = prefs.DoubleCalib;
            HighlightFailuresClicked = prefs.CalibrationHighlightFailures;
            ApplyCalibrationsClicked = prefs.CalibrationApplyCalibrations;
        }

        public bool Cancled { get; set; } = true;
        public string CalibCO_A { get; set; }
        public string CalibCO_B { get; set; }
        public string CalibCO_Metric { get; set; }
        public string CalibInputA { get; set; }
        public string CalibInputB { get; set; }
        public string CalibMetric { get; set; }
        public double CalibTolerance { get; set; }
        public int CalibMaxTries { get; set; }
        public bool DoubleCalibCLicked { get; set; }
        public bool HighlightFailuresClicked { get; set; }
        public bool ApplyCalibrationsClicked { get; set; }
        public bool CreateColumnsClicked { get; set; }

        public void SetDataFromAPI(string co_A, string inputA, string coMetric, string metric, double tolerance, int maxTries, bool updateSheet, bool doubleCalib, bool highlightFailures, bool applyCalibrations)
        {
            CalibCO_A = co_A;
            CalibInputA = inputA;
            CalibCO_Metric = coMetric;
            CalibMetric = metric;
            CalibTolerance = tolerance;
            CalibMaxTries = maxTries;
            CreateColumnsClicked = updateSheet;
            DoubleCalibCLicked = doubleCalib;
            HighlightFailuresClicked = highlightFailures;
            ApplyCalibrationsClicked = applyCalibrations;
            Cancled = false;
        }

        /// <summary>
        /// Selects the calibration inputs and metric where they are not selected yet, so the
        /// sheets get their columns.
        /// </summary>
        public void CreateColumns()
        {
            Preferences prefs = myBrain.GetPreferences();
            var needed = new List<Tuple<string, string>> { Tuple.Create(CalibInputA, TPXLConstants.InputTypeInput), Tuple.Create(CalibMetric, TPXLConstants.InputTypeMetric) };
            if (DoubleCalibCLicked) needed.Add(Tuple.Create(CalibInputB, TPXLConstants.InputTypeInput));
            foreach (var n in needed.Where(n => !string.IsNullOrEmpty(n.Item1) && !prefs.selectedImpMet.Values.Any(s => s.Name == n.Item1)))
            {
                int order = prefs.selectedImpMet.Count == 0 ? 0 : prefs.selectedImpMet.Keys.Max() + 1;
                prefs.selectedImpMet.Add(order, new InputMetricSelection { Name = n.Item1, Type = n.Item2, Order = order, FullPath = n.Item2 + Constants.Delimiter + n.Item1 });
            }
            myBrain.UpdatePreferences(prefs);
            myBrain.SavePreferenceData();
            myBrain.FillExcelFromPreferences();
        }
    }

    /// <summary>
    /// The preferences dialog: works on a copy, so a cancel leaves the brain's preferences as
    /// they were.
    /// </summary>
    public class SheetSelectorViewModel
    {
        private readonly IBrain myBrain;
        private Preferences myPrefs;

        public SheetSelectorViewModel(IBrain brain)
        {
            myBrain = brain;
        }

        public bool IsCancled { get; set; } = true;

        public void SetPrefs(Preferences prefs)
        {
            myPrefs = new Preferences();
            myPrefs.LoadFromXml(prefs.GetPreferencesAsXml());
        }

        public Preferences GetPrefs()
        {
            return myPrefs;
        }
    }

    /// <summary>
    /// The columns of the input/metric sheet: each column is one input, metric or unit, held as
    /// its name, type and full path ("type~!~name"). One column is the current one, which the
    /// column calls work on.
    /// </summary>
    public class SelInputMetricsViewModel
    {
        private readonly string myTPVersion;
        private IBrain myBrain;
        private List<InputMetricSelection> myColumns = new List<InputMetricSelection>();
        private int myCurrent;
        private bool includeAllInputs, onlyOnCalculate, onlyOnOpen;

        public SelInputMetricsViewModel(string tpVersion, bool displayEmptyInpMetMsg)
        {
            myTPVersion = tpVersion;
            DisplayEmptyInpMetMsg = displayEmptyInpMetMsg;
        }

        public bool DisplayEmptyInpMetMsg { get; private set; }
        public bool IsCancled { get; private set; }

        public void ConfigureVM(SortedDictionary<int, InputMetricSelection> selected, IBrain brain)
        {
            myBrain = brain;
            myColumns = selected.Values.ToList();
            Preferences prefs = brain.GetPreferences();
            includeAllInputs = prefs.IncludeAllInputs;
            onlyOnCalculate = prefs.OnlyUpdateOutputsOnCalculate;
            onlyOnOpen = prefs.OnlyUpdateOutputsOnOpen;
        }

        public void SetDisplayEmptyInpMetMsg(bool display)
        {
            DisplayEmptyInpMetMsg = display;
        }

        /// <summary>Each column as [name, type, full path].</summary>
        public List<List<string>> GetSetInpMetData()
        {
            return myColumns.Select(c => new List<string> { c.Name, c.Type, c.FullPath }).ToList();
        }

        public object[,] GetColumnData()
        {
            object[,] ret = new object[myColumns.Count, 3];
            for (int i = 0; i < myColumns.Count; i++)
            {
                ret[i, 0] = myColumns[i].Name;
                ret[i, 1] = myColumns[i].Type;
                ret[i, 2] = myColumns[i].FullPath;
            }
            return ret;
        }

        /// <summary>
        /// The children of a tree path: the kinds Input and Metric at the top, then the names
        /// TruePlanning offers of that kind.
        /// </summary>
        public object[,] GetTreeData(string path)
        {
            List<string> items = string.IsNullOrEmpty(path)
                ? new List<string> { TPXLConstants.InputTypeInput, TPXLConstants.InputTypeMetric }
                : myBrain.GetCatalog(path);
            return Column(items);
        }

        internal static object[,] Column(List<string> items)
        {
            object[,] ret = new object[items.Count, 1];
            for (int i = 0; i < items.Count; i++)
            {
                ret[i, 0] = items[i];
            }
            return ret;
        }

        public void SetCurrentColumn(int colNumb)
        {
            myCurrent = colNumb;
        }

        public void AddColClicked()
        {
            myColumns.Add(Blank());
            myCurrent = myColumns.Count - 1;
        }

        public void ClearColumn()
        {
            myColumns[myCurrent] = Blank();
        }

        public void RemoveColumn()
        {
            myColumns.RemoveAt(myCurrent);
            myCurrent = Math.Max(0, Math.Min(myCurrent, myColumns.Count - 1));
        }

        public void RemoveAllColumns()
        {
            myColumns.Clear();
            myCurrent = 0;
        }

        /// <summary>A unit column for the current input, right of it.</summary>
        public void AddUnit()
        {
            InputMetricSelection input = myColumns[myCurrent];
            string name = input.Name + TPXLConstants.UnitsStr;
            myColumns.Insert(myCurrent + 1, new InputMetricSelection { Name = name, Type = TPXLConstants.InputTypeUnit, FullPath = TPXLConstants.InputTypeUnit + Constants.Delimiter + name });
        }

        /// <summary>Puts the input or metric at a tree path ("type~!~name") into the current column.</summary>
        public void SetColumnData(string value, string type)
        {
            string[] parts = value.Split(new[] { Constants.Delimiter }, StringSplitOptions.None);
            myColumns[myCurrent] = new InputMetricSelection { Name = parts.Last(), Type = parts.First(), FullPath = value };
        }

        /// <summary>Takes the columns of the Cost Objects sheet: the metrics TruePlanning names, the rest inputs.</summary>
        public void ImportFromPBS()
        {
            ExcelData sheet = myBrain.GetSheetDataByName(Constants.SheetIdCostObject);
            List<string> metrics = myBrain.GetCatalog(TPXLConstants.InputTypeMetric);
            myColumns.Clear();
            for (int c = 1; c < sheet.ColCnt; c++)
            {
                string name = Convert.ToString(sheet.Data[0, c]);
                string type = metrics.Contains(name) ? TPXLConstants.InputTypeMetric : TPXLConstants.InputTypeInput;
                myColumns.Add(new InputMetricSelection { Name = name, Type = type, FullPath = type + Constants.Delimiter + name });
            }
        }

        public void IncludeAllInputsChanged(bool includeAll)
        {
            includeAllInputs = includeAll;
        }

        public void UpdateOutputsOnlyOnCalculate(bool onlyUpdate)
        {
            onlyOnCalculate = onlyUpdate;
        }

        public void UpdateOutputsOnlyOnOpen(bool onlyUpdate)
        {
            onlyOnOpen = onlyUpdate;
        }

        public void RemoveColumns(List<int> columns)
        {
            myColumns = myColumns.Where((c, i) => !columns.Contains(i)).ToList();
        }

        public void SetupMCOptimizer(List<List<string>> inpMetData)
        {
            myColumns = inpMetData.Select(c => new InputMetricSelection { Name = c[0], Type = c[1], FullPath = c[2] }).ToList();
        }

        /// <summary>
        /// Stores the columns, in their order, as the selected inputs and metrics, with the three
        /// choices, and adds those the Cost Objects sheet lacks to it.
        /// </summary>
        public void OKClicked()
        {
            Preferences prefs = myBrain.GetPreferences();
            prefs.selectedImpMet = new SortedDictionary<int, InputMetricSelection>();
            foreach (InputMetricSelection column in myColumns.Where(c => c.Name != Constants.InputMetricSelectionBlank))
            {
                column.Order = prefs.selectedImpMet.Count;
                prefs.selectedImpMet.Add(column.Order, column);
            }
            prefs.IncludeAllInputs = includeAllInputs;
            prefs.OnlyUpdateOutputsOnCalculate = onlyOnCalculate;
            prefs.OnlyUpdateOutputsOnOpen = onlyOnOpen;
            myBrain.UpdatePreferences(prefs);
            myBrain.SavePreferenceData();
            myBrain.FillExcelFromPreferences();
            IsCancled = false;
        }

        public void CancelClicked()
        {
            IsCancled = true;
        }

        private static InputMetricSelection Blank()
        {
            return new InputMetricSelection { Name = Constants.InputMetricSelectionBlank, Type = "", FullPath = "" };
        }
    }

    /// <summary>
    /// The temporal inputs shown on the Temporals sheet, as full paths: one is picked in the tree
    /// or the list, then added or removed; OK stores them in the preferences.
    /// </summary>
    public class TemporalSelectedViewModel
    {
        private readonly string myTPVersion;
        private IBrain myBrain;
        private string myToAdd, myToRemove;

        public TemporalSelectedViewModel(string tpVersion)
        {
            myTPVersion = tpVersion;
        }

        public List<string> SelectedTemporals { get; private set; } = new List<string>();
        public bool IsCancled { get; private set; }

        public void ConvfigureVM(List<string> selected, IBrain brain)
        {
            myBrain = brain;
            SelectedTemporals = new List<string>(selected);
        }

        public object[,] GetTreeData(string path) => SelInputMetricsViewModel.Column(myBrain.GetCatalog(TPXLConstants.InputTypeTemporal));
        public object[,] GetSelectedTemporals() => SelInputMetricsViewModel.Column(SelectedTemporals);
        public void SelectedToBeTreeNode(string temporal) { myToAdd = temporal; }
        public void InputSelectedForRemoval(string temporal) { myToRemove = temporal; }

        public void AddButtonPressed()
        {
            if (myToAdd != null && !SelectedTemporals.Contains(myToAdd)) SelectedTemporals.Add(myToAdd);
        }

        public void RemoveButtonPressed()
        {
            SelectedTemporals.Remove(myToRemove);
        }

        public void ClearButtonPressed()
        {
            SelectedTemporals.Clear();
        }

        /// <summary>Stores the selection in the preferences.</summary>
        public void OKClicked()
        {
            Preferences prefs = myBrain.GetPreferences();
            prefs.UpdateSelectedTemporalInputs(SelectedTemporals);
            myBrain.UpdatePreferences(prefs);
            myBrain.SavePreferenceData();
            IsCancled = false;
        }

        public void CancleClicked()
        {
            IsCancled = true;
        }
    }

    /// <summary>
    /// The calculators of the complete parameter set, picked and added or removed like the
    /// temporals; OK stores them in the preferences.
    /// </summary>
    public class CalculatorSelectedViewModel
    {
        private readonly string myTPVersion;
        private IBrain myBrain;
        private string myToAdd, myToRemove;

        public CalculatorSelectedViewModel(string tpVersion)
        {
            myTPVersion = tpVersion;
        }

        public SortedDictionary<int, CalculatorSelection> SelectedCalculators { get; private set; } = new SortedDictionary<int, CalculatorSelection>();

        public void ConvfigureVM(SortedDictionary<int, CalculatorSelection> selected, IBrain brain)
        {
            myBrain = brain;
            SelectedCalculators = new SortedDictionary<int, CalculatorSelection>(selected);
        }

        public object[,] GetTreeData(string path) => SelInputMetricsViewModel.Column(myBrain.GetCatalog(TPXLConstants.CalculatorType));
        public object[,] GetSelectedCalculators() => SelInputMetricsViewModel.Column(SelectedCalculators.Values.Select(c => c.FullPath).ToList());
        public void SelectedToBeTreeNode(string calculator) { myToAdd = calculator; }
        public void CalculatorSelectedForRemoval(string calculator) { myToRemove = calculator; }

        /// <summary>Adds the picked calculator ("catalog.name") after the others.</summary>
        public void AddButtonPressed()
        {
            if (myToAdd == null || SelectedCalculators.Values.Any(c => c.FullPath == myToAdd)) return;
            int order = SelectedCalculators.Count == 0 ? 0 : SelectedCalculators.Keys.Max() + 1;
            string name = myToAdd.Split(new[] { Constants.CalculatorNameDelimiter }, StringSplitOptions.None).Last();
            SelectedCalculators.Add(order, new CalculatorSelection { Name = name, Order = order, Type = TPXLConstants.CalculatorType, FullPath = myToAdd });
        }

        public void RemoveButtonPressed()
        {
            foreach (int key in SelectedCalculators.Where(c => c.Value.FullPath == myToRemove).Select(c => c.Key).ToList())
            {
                SelectedCalculators.Remove(key);
            }
        }

        public void ClearButtonPressed()
        {
            SelectedCalculators.Clear();
        }

        public void OKClicked()
        {
            Preferences prefs = myBrain.GetPreferences();
            prefs.UpdateSelectedCalculators(SelectedCalculators);
            myBrain.UpdatePreferences(prefs);
            myBrain.SavePreferenceData();
        }

        public void CancleClicked()
        {
        }
    }

    /// <summary>
    /// The favourite reports of TruePlanning, for the cost object on a row of the Cost Objects
    /// sheet.
    /// </summary>
    public class ReportsViewModel
    {
        private readonly IBrain myBrain;
        private readonly int myRow;

        public ReportsViewModel(IBrain brain, int row)
        {
            myBrain = brain;
            myRow = row;
        }

        /// <summary>The row of the Cost Objects sheet whose cost object the report is for.</summary>
        public int Row => myRow;

        public object[,] CreateReportSheet(string favoriteName, int row)
        {
            return myBrain.GetReport(favoriteName, row);
        }
    }
}
