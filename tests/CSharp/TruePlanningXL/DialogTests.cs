/*
 * Drives the add-in's dialogs end to end inside a hosted Excel session. Opening a modal dialog
 * blocks the caller until it closes, so each test calls Answer before the ribbon click or
 * view-model call that shows the dialog. Answer then fills in the dialog and presses OK. Find and
 * Check locate controls in a form and tick list items by their exact text. MakeProject exports a
 * small TruePlanning project into the test folder. Each test checks the result afterwards through
 * the automation API's sheet data, a ribbon label or the saved preferences.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
using Microsoft.Office.Tools.Ribbon;
using TruePlanningXLAddin;
using TruePlanningXLDomain;
using TruePlanningXLVM.ViewModels;
using Xunit;
using TP = TruePlanningApi_16_2;

namespace Program.Tests.TruePlanningXL
{
    /// <summary>
    /// The add-in's dialogs, opened from the ribbon or the main view model and answered as a user
    /// would, with the effect each job has after OK.
    /// </summary>
    public class DialogTests : OpenWorkbookTests
    {
        /// <summary>Answers the next dialog (of that title when given) once it shows: set does what the user does in it, then OK is pressed.</summary>
        internal static void Answer(Action<Form> set, string title = null)
        {
            // This is the WinForms timer, so Tick arrives through the message loop that the modal
            // dialog keeps pumping. That lets the handler reach the form while the call that
            // opened it is still waiting.
            var timer = new Timer { Interval = 50 };
            timer.Tick += (s, e) =>
            {
                // LastOrDefault takes the most recently opened visible form. The title filter
                // keeps a visible form with another title from being taken. When nothing matches,
                // the handler returns and the timer polls again 50 ms later.
                Form f = System.Windows.Forms.Application.OpenForms.Cast<Form>().LastOrDefault(o => o.Visible && (title == null || o.Text == title));
                if (f == null) return;
                // Disposing before set runs means each Answer handles at most one dialog, so a
                // later dialog needs its own Answer.
                timer.Dispose();
                // The finally sets OK even when set throws, for example from a failed Assert, so
                // the dialog still closes and the blocked call returns.
                try { set(f); } finally { f.DialogResult = DialogResult.OK; }
            };
            timer.Start();
        }

        /// <summary>
        /// Searches depth first: each child in collection order is returned if it is a T, otherwise
        /// the first T found inside it. When several controls match, the first one found wins, and
        /// null comes back when none do.
        /// </summary>
        static T Find<T>(Control c) where T : Control => c.Controls.Cast<Control>().Select(x => x as T ?? Find<T>(x)).FirstOrDefault(x => x != null);

        internal static void Check(Form f, params string[] items)
        {
            CheckedListBox list = Find<CheckedListBox>(f);
            // An item whose text is not in the list gives IndexOf -1, and SetItemChecked rejects
            // that with an exception.
            foreach (string item in items) list.SetItemChecked(list.Items.IndexOf(item), true);
        }

        /// <summary>A project with an assembly "Array" holding a hardware component "Antenna".</summary>
        string MakeProject()
        {
            TP.Application app = new TP.Application();
            TP.Project p = app.NewProject("Radar", null, null, Type.Missing, 0);
            // The first cost object of a new project is taken as its root. New returns the object
            // it creates, so the chained call puts "Antenna" under "Array".
            TP.CostObject root = p.CostObjects.Cast<TP.CostObject>().First();
            root.New(app.CostObjectDefinitions.ItemByName("Assembly"), "Array", TP.InsertAs.Child)
                .New(app.CostObjectDefinitions.ItemByName("Hardware Component"), "Antenna", TP.InsertAs.Child);
            p.Export("Radar", Dir);
            // Returns the path the export is expected to write, which is the project name plus
            // .tpprj inside Dir.
            return Path.Combine(Dir, "Radar.tpprj");
        }

        [Fact]
        public void PreferencesSetInTheDialogAreKeptForTheNextSession()
        {
            Answer(f => ((Preferences)Find<PropertyGrid>(f).SelectedObject).AutoCalc = true);
            Assert.True(Host.ClickButton("btn_Prefs"));
            // Ending this host closes the session. Only what the add-in wrote to the preferences
            // folder can reach the next host.
            Host.Dispose();
            // The new host reads the same folder, because the registry value set by AddInTests is
            // still in place.
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                host.NewWorkbook();
                Preferences shown = null;
                Answer(f => shown = (Preferences)Find<PropertyGrid>(f).SelectedObject);
                host.ClickButton("btn_Prefs");
                // shown is already set here because ClickButton returns only after the modal
                // dialog was answered.
                Assert.True(shown.AutoCalc);
            }
        }

        [Fact]
        public void OpeningWithNothingSelectedAsksForTheColumnsOfTheCostObjectsSheet()
        {
            string file = MakeProject();
            // With no columns selected, opening asks for them. Items are named "Type~!~Name", and
            // the two checked ones should follow the three fixed columns.
            Answer(f => Check(f, "Input~!~Weight", "Metric~!~Estimated Cost"));

            Api.OpenProject(file, false, null, null);

            object[,] sheet = Api.GetSheetData("Cost Objects");
            // Sheet data is indexed from zero, and row 0 holds the headers.
            Assert.Equal(new object[] { "Level", "Name", "Cost Object Type", "Weight", "Estimated Cost" }, new[] { sheet[0, 0], sheet[0, 1], sheet[0, 2], sheet[0, 3], sheet[0, 4] });
            Assert.Equal("Project: Radar.tpprj", ((RibbonControl)Host.FindControl("grp_Project")).Label);
        }

        [Fact]
        public void CreateDialogsCountryAndEscalationMakeTheProject()
        {
            string file = Path.Combine(Dir, "Probe.tpprj");
            Workbook wb = Host.Application.ActiveWorkbook;
            ((Worksheet)wb.Worksheets[1]).Name = "Cost Objects";
            // Headers plus two rows at levels 0 and 1 give the create command a cost-object tree
            // to build.
            Host.ChangeCells("A1:C3", new object[,] { { "Level", "Name", "Cost Object Type" }, { 0, "Probe", "System Folder" }, { 1, "Body", "Assembly" } });
            Answer(f =>
            {
                // The first ComboBox found is set to the country. The year is the last ComboBox
                // directly inside the form's first child control.
                Find<ComboBox>(f).SelectedItem = "United Kingdom";
                f.Controls[0].Controls.OfType<ComboBox>().Last().SelectedItem = "2015";
            });

            ((ThisAddIn)Host.AddIn).GetMainVM().CreateProject(wb.Name, fileName: file);

            Assert.Equal(file, Api.GetCurrentProject());
            TP.Project project = new TP.Application().OpenProject(file, Type.Missing, Type.Missing);
            Assert.Equal("United Kingdom", project.Country.Name);
        }

        [Fact]
        public void CheckedCalculatorGetsItsSheetWhereLookupPutsTheChosenValue()
        {
            Answer(f => Check(f, "Hardware Component.Weight.Weight Calculator"));
            Assert.True(Host.ClickButton("btn_SelCalculators"));
            // This second answer is for the column dialog that opening the project shows, queued
            // after the calculator dialog has closed.
            Answer(f => Check(f, "Input~!~Weight"));
            Api.OpenProject(MakeProject(), false, null, null);
            ((Worksheet)Host.Application.ActiveWorkbook.Worksheets["Weight Calculator"]).Activate();
            // A3 names the cost object, and selecting B3 marks the cell that the lookup fills.
            Host.ChangeCells("A3", "Antenna");
            ((Worksheet)Host.Application.ActiveSheet).Range["B3"].Select();
            Answer(f => Find<ComboBox>(f).SelectedItem = "Steel");

            Assert.True(Host.ClickButton("btn_calcLookup"));

            // Row 2, column 1 is B3 in zero-based indexes. Comparing as a string accepts either a
            // number or text in the cell.
            Assert.Equal("7.85", Convert.ToString(Api.GetSheetData("Weight Calculator")[2, 1]));
        }

        [Fact]
        public void TemporalCheckedFromTheCatalogIsKeptAndUncheckedIsDropped()
        {
            Api.LaunchTemporalSelector();
            Api.SelectTemporals_SelectForAdd("Hardware~!~Weight~!~Weight");
            Api.SelectTemporals_Add();
            // Selecting through the API before any project is open puts the temporal into the
            // preferences, so the dialog should show it checked.
            Api.SelectTemporals_OK();
            Api.OpenProject(MakeProject(), false, null, null);
            bool wasChecked = false;
            Answer(f =>
            {
                CheckedListBox list = Find<CheckedListBox>(f);
                wasChecked = list.GetItemChecked(list.Items.IndexOf("Hardware~!~Weight~!~Weight"));
                // The test relies on the catalog-selected entry being item 0 when it unchecks it.
                list.SetItemChecked(0, false);
                Assert.DoesNotContain("Temporal~!~Input~!~Weight", list.Items.Cast<string>());
                Check(f, "Temporal~!~Input~!~Production Quantity");
            });

            Assert.True(Host.ClickButton("btn_SelTemporals"));

            Assert.True(wasChecked);
            Api.LaunchTemporalSelector();
            // Only the temporal checked in the dialog remains, so unchecking dropped the one that
            // came from the catalog.
            Assert.Equal(new object[,] { { "Temporal~!~Input~!~Production Quantity" } }, Api.SelectTemporals_GetSelectedTemporals());
        }

        [Fact]
        public void FavoriteReportNamedInTheDialogGetsItsOwnSheet()
        {
            Answer(f => Check(f, "Metric~!~Estimated Cost"));
            Api.OpenProject(MakeProject(), false, null, null);
            Api.Calculate();
            Answer(f => Find<TextBox>(f).Text = "Cost by Activity");

            ((ThisAddIn)Host.AddIn).GetMainVM().FavoritesReport(Host.Application.ActiveWorkbook.Name, 3);

            object[,] report = Api.GetSheetData("Cost by Activity");
            Assert.Equal(new object[] { "Activity", "Labor Hours", "Cost" }, new[] { report[0, 0], report[0, 1], report[0, 2] });
            // Four rows are one header row plus three activity rows.
            Assert.Equal(4, report.GetLength(0));
        }

        [Fact]
        public void CalibrationSetupSelectsItsInputAndMetric()
        {
            Answer(f =>
            {
                var vm = (CalibSetupViewModel)Find<PropertyGrid>(f).SelectedObject;
                vm.CalibInputA = "Weight";
                vm.CalibMetric = "Estimated Cost";
                // CreateColumnsClicked asks the setup to add the chosen input and metric as sheet
                // columns. The selector's column data checks this as rows of name, type and full
                // path.
                vm.CreateColumnsClicked = true;
            });

            Assert.True(Host.ClickButton("btn_SetupCalibration"));

            Api.LaunchInputMetricSelector();
            Assert.Equal(new object[,] { { "Weight", "Input", "Input~!~Weight" }, { "Estimated Cost", "Metric", "Metric~!~Estimated Cost" } }, Api.SelectInputsMetrics_GetColumnData());
        }

        [Fact]
        public void HelpListsTheJobsOfTheRibbon()
        {
            string text = null;
            Answer(f => text = Find<TextBox>(f).Text);

            Host.ClickButton("btn_Help");

            // The help text is read from the dialog's first TextBox before OK closes it.
            Assert.Contains("Setup: Select Inputs/Metrics, Select Calculators, Select Temporals, Preferences", text);
        }
    }
}
