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
        /// Lays the calibration columns that the stored preferences name onto the sheets.
        /// </summary>
        public void CreateColumns()
        {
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
    /// The columns of the input/metric sheet: each column is one input or metric, held as its
    /// name, type and full path.
    /// </summary>
    public class SelInputMetricsViewModel
    {
        private readonly string myTPVersion;
        private IBrain myBrain;
        private List<InputMetricSelection> myColumns = new List<InputMetricSelection>();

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

        public void RemoveColumns(List<int> columns)
        {
            myColumns = myColumns.Where((c, i) => !columns.Contains(i)).ToList();
        }

        public void SetupMCOptimizer(List<List<string>> inpMetData)
        {
            myColumns = inpMetData.Select(c => new InputMetricSelection { Name = c[0], Type = c[1], FullPath = c[2] }).ToList();
        }

        /// <summary>Stores the columns, in their order, as the selected inputs and metrics.</summary>
        public void OKClicked()
        {
            Preferences prefs = myBrain.GetPreferences();
            prefs.selectedImpMet = new SortedDictionary<int, InputMetricSelection>();
            for (int i = 0; i < myColumns.Count; i++)
            {
                myColumns[i].Order = i;
                prefs.selectedImpMet.Add(i, myColumns[i]);
            }
            myBrain.UpdatePreferences(prefs);
            myBrain.SavePreferenceData();
            IsCancled = false;
        }

        public void CancelClicked()
        {
            IsCancled = true;
        }
    }

    /// <summary>The temporal inputs shown on the Temporals sheet, as full paths.</summary>
    public class TemporalSelectedViewModel
    {
        private readonly string myTPVersion;
        private IBrain myBrain;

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

        public void OKClicked()
        {
            IsCancled = false;
        }

        public void CancleClicked()
        {
            IsCancled = true;
        }
    }

    /// <summary>The calculators of the complete parameter set; OK stores them in the preferences.</summary>
    public class CalculatorSelectedViewModel
    {
        private readonly string myTPVersion;
        private IBrain myBrain;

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

        public void OKClicked()
        {
            Preferences prefs = myBrain.GetPreferences();
            prefs.UpdateSelectedCalculators(SelectedCalculators);
            myBrain.UpdatePreferences(prefs);
            myBrain.SavePreferenceData();
        }
    }

    /// <summary>
    /// Favourite reports of the cost object on the given row of the Cost Objects sheet.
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

        /// <summary>
        /// The favourite's columns (named on the sheet of that name, in its header row) for the
        /// cost object's row of the Cost Objects sheet.
        /// </summary>
        public object[,] CreateReportSheet(string favoriteName, int row)
        {
            object[,] favorite = myBrain.GetSheetDataByName(favoriteName).Data;
            object[,] costObjects = myBrain.GetSheetDataByName("Cost Objects").Data;
            var headers = Enumerable.Range(0, costObjects.GetLength(1)).Select(c => Convert.ToString(costObjects[0, c])).ToList();
            int cols = favorite.GetLength(1);
            object[,] report = new object[2, cols];
            for (int c = 0; c < cols; c++)
            {
                string header = Convert.ToString(favorite[0, c]);
                int at = headers.IndexOf(header);
                report[0, c] = header;
                report[1, c] = at < 0 || row >= costObjects.GetLength(0) ? null : costObjects[row, at];
            }
            return report;
        }
    }
}
