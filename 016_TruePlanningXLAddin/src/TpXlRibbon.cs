/*
 * A single ribbon tab is built in code: helper methods make each button and group and add the
 * groups to the tab in the order they are created. Each click handler reads the active workbook,
 * sheet or cell from Excel when it runs and passes them to the main view model from Globals. The
 * open, save and create handlers first ask for a file through a standard file dialog and call the
 * view model only on OK.
 */
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Ribbon;
using TruePlanningXLVM.ViewModels;

namespace TruePlanningXLAddin
{
    /// <summary>
    /// The TruePlanning tab of Excel's ribbon: one button a job, each handing the job to the main
    /// view model with the active workbook's name.
    /// </summary>
    public partial class TpXlRibbon : RibbonBase
    {
        /// <summary>
        /// These fields are internal so that the add-in can reach them: SetMenuStatus sets tips and
        /// labels, and the help dialog walks the groups.
        /// </summary>
        internal RibbonTab tab_TruePlanning;
        internal RibbonGroup grp_Project, grp_Calculate, grp_Setup, grp_Results;
        internal RibbonButton btn_Open, btn_Save, btn_SaveAs, btn_Create;
        internal RibbonButton btn_Calc, btn_RunCalc, btn_calcLookup, btn_SetupCalibration, btn_RunCalib;
        internal RibbonButton btn_SelInpMet, btn_SelCalculators, btn_SelTemporals, btn_Prefs;
        internal RibbonButton btn_findingsFull, btn_InputDiff, btn_GetPivot;
        internal RibbonMenu menu_MC, menu_Help;
        internal RibbonButton btn_MCOptimizer, btn_MCDetail, btn_Help, btn_About;

        /// <summary>
        /// The base constructor needs Globals.Factory, so that must be set before
        /// CreateRibbonObjects creates the ribbon.
        /// </summary>
        public TpXlRibbon() : base(Globals.Factory.GetRibbonFactory())
        {
            InitializeComponent();
        }

        /// <summary>
        /// The tab has to exist before the first Group call, because Group adds each group to it.
        /// Groups appear on the tab in call order, and both menus are built before grp_Results
        /// because they are passed into it.
        /// </summary>
        private void InitializeComponent()
        {
            tab_TruePlanning = Factory.CreateRibbonTab();
            tab_TruePlanning.Name = "tab_TruePlanning";
            tab_TruePlanning.Label = "TruePlanning";
            grp_Project = Group("grp_Project", "Project",
                btn_Open = Button("btn_Open", "Open", btn_Open_Click),
                btn_Create = Button("btn_Create", "Create", btn_Create_Click),
                btn_Save = Button("btn_Save", "Save", btn_Save_Click),
                btn_SaveAs = Button("btn_SaveAs", "Save As", btn_SaveAs_Click));
            grp_Calculate = Group("grp_Calculate", "Calculate",
                btn_Calc = Button("btn_Calc", "Calculate", btn_Calc_Click),
                btn_RunCalc = Button("btn_RunCalc", "Run Calculators", btn_RunCalc_Click),
                btn_calcLookup = Button("btn_calcLookup", "Lookup", btn_calcLookup_Click),
                btn_SetupCalibration = Button("btn_SetupCalibration", "Setup Calibration", btn_SetupCalibration_Click),
                btn_RunCalib = Button("btn_RunCalib", "Calibrate", btn_RunCalib_Click));
            grp_Setup = Group("grp_Setup", "Setup",
                btn_SelInpMet = Button("btn_SelInpMet", "Select Inputs/Metrics", btn_SelInpMet_Click),
                btn_SelCalculators = Button("btn_SelCalculators", "Select Calculators", btn_SelCalculators_Click),
                btn_SelTemporals = Button("btn_SelTemporals", "Select Temporals", btn_SelTemporals_Click),
                btn_Prefs = Button("btn_Prefs", "Preferences", btn_Prefs_Click));
            menu_MC = Factory.CreateRibbonMenu();
            menu_MC.Name = "menu_MC";
            menu_MC.Label = "MC Optimizer";
            menu_MC.Items.Add(btn_MCOptimizer = Button("btn_MCOptimizer", "Setup MC Optimizer", btn_MCOptimizer_Click));
            menu_MC.Items.Add(btn_MCDetail = Button("btn_MCDetail", "Detailed MC Results", btn_MCDetail_Click));
            menu_Help = Factory.CreateRibbonMenu();
            menu_Help.Name = "menu_Help";
            menu_Help.Label = "Help";
            menu_Help.Items.Add(btn_Help = Button("btn_Help", "Help", btn_Help_Click));
            menu_Help.Items.Add(btn_About = Button("btn_About", "About", btn_About_Click));
            grp_Results = Group("grp_Results", "Results",
                btn_findingsFull = Button("btn_findingsFull", "Findings", btn_findingsFull_Click),
                btn_InputDiff = Button("btn_InputDiff", "Input Diff", btn_InputDiff_Click),
                btn_GetPivot = Button("btn_GetPivot", "Pivot Data", btn_GetPivot_Click),
                menu_MC, menu_Help);
            Name = "TpXlRibbon";
            RibbonType = "Microsoft.Excel.Workbook";
            Tabs.Add(tab_TruePlanning);
        }

        /// <summary>
        /// Button creates a named, labelled button and wires its Click handler.
        /// </summary>
        private RibbonButton Button(string name, string label, RibbonControlEventHandler click)
        {
            RibbonButton b = Factory.CreateRibbonButton();
            b.Name = name;
            b.Label = label;
            b.Click += click;
            return b;
        }

        /// <summary>
        /// Group adds the items in argument order and attaches the new group to the tab.
        /// </summary>
        private RibbonGroup Group(string name, string label, params RibbonControl[] items)
        {
            RibbonGroup g = Factory.CreateRibbonGroup();
            g.Name = name;
            g.Label = label;
            foreach (RibbonControl item in items)
            {
                g.Items.Add(item);
            }
            tab_TruePlanning.Groups.Add(g);
            return g;
        }

        /// <summary>
        /// These properties are resolved again on every click, so each job acts on whatever
        /// workbook, sheet and cell are active at that moment.
        /// </summary>
        private static MainViewModel VM => Globals.ThisAddIn.GetMainVM();
        private static Microsoft.Office.Interop.Excel.Application Excel => Globals.ThisAddIn.Application;
        private static string WbName => Excel.ActiveWorkbook.Name;

        private void btn_Open_Click(object sender, RibbonControlEventArgs e)
        {
            using (OpenFileDialog dlg = new OpenFileDialog { Filter = "TruePlanning projects (*.tpprj)|*.tpprj" })
            {
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    // CalculateBeforeSave() is evaluated as an argument before OpenProject runs.
                    VM.OpenProject(WbName, dlg.FileName, VM.CalculateBeforeSave());
                }
            }
        }

        private void btn_Save_Click(object sender, RibbonControlEventArgs e) => VM.SaveProject(WbName, VM.CalculateBeforeSave());

        private void btn_SaveAs_Click(object sender, RibbonControlEventArgs e)
        {
            using (SaveFileDialog dlg = new SaveFileDialog { Filter = "TruePlanning projects (*.tpprj)|*.tpprj" })
            {
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    VM.SaveAsProject(WbName, VM.CalculateBeforeSave(), dlg.FileName);
                }
            }
        }

        private void btn_Create_Click(object sender, RibbonControlEventArgs e)
        {
            using (SaveFileDialog dlg = new SaveFileDialog { Filter = "TruePlanning projects (*.tpprj)|*.tpprj" })
            {
                if (dlg.ShowDialog() == DialogResult.OK)
                {
                    // The named argument sets only the file name and leaves the other optional
                    // parameters at their defaults.
                    VM.CreateProject(WbName, fileName: dlg.FileName);
                }
            }
        }

        private void btn_Calc_Click(object sender, RibbonControlEventArgs e) => VM.CalculateProject(WbName);
        private void btn_RunCalc_Click(object sender, RibbonControlEventArgs e) => VM.RunCalculators(WbName);

        /// <summary>
        /// ActiveCell's Row and Column are 1-based Excel indexes and are passed on unchanged.
        /// </summary>
        private void btn_calcLookup_Click(object sender, RibbonControlEventArgs e)
        {
            Range cell = Excel.ActiveCell;
            VM.LookupCalcValues(WbName, (string)Excel.ActiveSheet.Name, cell.Row, cell.Column);
        }

        private void btn_SetupCalibration_Click(object sender, RibbonControlEventArgs e) => VM.SetupCalibration(WbName);
        private void btn_RunCalib_Click(object sender, RibbonControlEventArgs e) => VM.RunCalibration(WbName);
        private void btn_SelInpMet_Click(object sender, RibbonControlEventArgs e) => VM.LaunchInputMetricSelect(false, true);
        private void btn_SelCalculators_Click(object sender, RibbonControlEventArgs e) => VM.LaunchCalculatorSelector(true);
        private void btn_SelTemporals_Click(object sender, RibbonControlEventArgs e) => VM.LaunchTemporalSelect(true);
        private void btn_Prefs_Click(object sender, RibbonControlEventArgs e) => VM.LaunchPreferences();
        private void btn_findingsFull_Click(object sender, RibbonControlEventArgs e) => VM.FindingsFullLoad(WbName);
        private void btn_InputDiff_Click(object sender, RibbonControlEventArgs e) => VM.InputDiff(WbName);
        private void btn_GetPivot_Click(object sender, RibbonControlEventArgs e) => VM.GetPivotData(WbName);
        private void btn_MCOptimizer_Click(object sender, RibbonControlEventArgs e) => VM.SetupMCOptimizer(WbName);

        /// <summary>
        /// Detailed results are requested for the row of the active cell on the active sheet.
        /// </summary>
        private void btn_MCDetail_Click(object sender, RibbonControlEventArgs e) =>
            VM.DetailedMCResults(WbName, Excel.ActiveCell.Row, (string)Excel.ActiveSheet.Name);

        private void btn_Help_Click(object sender, RibbonControlEventArgs e) => VM.DisplayHelp();
        private void btn_About_Click(object sender, RibbonControlEventArgs e) => VM.DisplayAbout();
    }
}
