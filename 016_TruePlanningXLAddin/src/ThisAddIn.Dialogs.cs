/*
 * Each dialog event of the main view model gets a handler that builds a TpXlDialog, fills it from
 * the event's view model and writes the user's choice back onto that view model. The main view
 * model reads that state once the event returns. Every handler runs while its event is being
 * raised, so the modal dialog blocks the raising call until the user closes it. The handlers for
 * Create Project, Lookup and Reports return on Cancel without touching the view model, so its
 * canceled state stays as it was before the event. The status event reaches the ribbon through
 * SetMenuStatus.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Ribbon;
using TruePlanningXLDomain;
using TruePlanningXLVM.ViewModels;

namespace TruePlanningXLAddin
{
    public sealed partial class ThisAddIn
    {
        /// <summary>
        /// Answers the main view model's dialog events with the add-in's plain dialog, setting on
        /// each view model what the main view model reads back; a selector driven by an
        /// automation caller (showDialog false, or the calibration API) shows nothing.
        /// </summary>
        private void JoinDialogs(MainViewModel vm)
        {
            // The property grid edits the preferences object itself. Cancel only sets the flag and
            // does not undo edits already made in the grid.
            vm.LaunchPreferencesDialogEvent += (s, d) =>
            {
                using (var f = new TpXlDialog("Preferences"))
                {
                    f.Grid(d.VM.GetPrefs());
                    d.VM.IsCancled = !f.Ask();
                }
            };
            vm.LaunchMainViewInpMetDialogEvent += (s, d) =>
            {
                // When ShowDialog is false, the automation caller steps the selector through its
                // own API calls and no form is shown.
                if (!d.ShowDialog) return;
                using (var f = new TpXlDialog("Select Inputs/Metrics"))
                {
                    if (d.VM.DisplayEmptyInpMetMsg) f.Note("No inputs or metrics are selected: check those the Cost Objects sheet shows.");
                    // The catalog is a two-level tree: GetTreeData("") lists the types, and
                    // GetTreeData(type) lists the names under each one. Every entry becomes type +
                    // Constants.Delimiter + name.
                    var catalog = TpXlDialog.Column(d.VM.GetTreeData("")).SelectMany(type => TpXlDialog.Column(d.VM.GetTreeData(type)).Select(name => type + Constants.Delimiter + name));
                    // The third field of each current column is its path. Blank paths are dropped,
                    // so the column slots that are in use show up checked in sheet order.
                    CheckedListBox list = f.Checks("Columns of the Cost Objects sheet, in order", d.VM.GetSetInpMetData().Select(c => c[2]).Where(p => p != ""), catalog);
                    if (!f.Ask())
                    {
                        d.VM.CancelClicked();
                        return;
                    }
                    // The columns are rebuilt from nothing. Each checked path in list order adds a
                    // column and fills it, so the list order becomes the sheet's column order.
                    d.VM.RemoveAllColumns();
                    foreach (string path in TpXlDialog.Checked(list))
                    {
                        d.VM.AddColClicked();
                        d.VM.SetColumnData(path, "PBS");
                    }
                    d.VM.OKClicked();
                }
            };
            vm.LaunchTemporalsEvent += (s, d) =>
            {
                if (!d.ShowDialog) return;
                using (var f = new TpXlDialog("Select Temporals"))
                {
                    CheckedListBox list = f.Checks("Temporal inputs of the Temporals sheet", d.VM.SelectedTemporals.ToList(), TpXlDialog.Column(d.VM.GetTreeData("")));
                    if (!f.Ask())
                    {
                        d.VM.CancleClicked();
                        return;
                    }
                    // Clearing the selection first means any entry the user unchecked drops out,
                    // and each checked path is then added back one at a time.
                    d.VM.ClearButtonPressed();
                    foreach (string path in TpXlDialog.Checked(list))
                    {
                        d.VM.SelectedToBeTreeNode(path);
                        d.VM.AddButtonPressed();
                    }
                }
            };
            vm.SelectCalculatorsEvent += (s, d) =>
            {
                if (!d.ShowDialog) return;
                using (var f = new TpXlDialog("Select Calculators"))
                {
                    // The calculators already chosen are matched by FullPath against the catalog's
                    // entries.
                    CheckedListBox list = f.Checks("Calculators of the complete parameter set", d.VM.SelectedCalculators.Values.Select(c => c.FullPath).ToList(), TpXlDialog.Column(d.VM.GetTreeData("")));
                    if (!f.Ask())
                    {
                        d.VM.CancleClicked();
                        return;
                    }
                    d.VM.ClearButtonPressed();
                    foreach (string path in TpXlDialog.Checked(list))
                    {
                        d.VM.SelectedToBeTreeNode(path);
                        d.VM.AddButtonPressed();
                    }
                    d.VM.OKClicked();
                }
            };
            vm.LaunchSetupCalibrationEvent += (s, d) =>
            {
                // An API-driven calibration leaves Cancled unchanged, because the caller has
                // already set up the view model.
                if (d.IsAPI) return;
                using (var f = new TpXlDialog("Setup Calibration"))
                {
                    // The property grid writes straight into the calibration view model's
                    // properties.
                    f.Grid(d.VM);
                    d.VM.Cancled = !f.Ask();
                }
            };
            vm.CreateProjectInfoEvent += (s, d) =>
            {
                CreateProjectInfoViewModel p = d.VM;
                using (var f = new TpXlDialog("Create Project"))
                {
                    ComboBox country = f.Choice("Country", p.Countries, p.CountryName);
                    // The global escalation sets come first and the imported ones after, which the
                    // code below depends on when it tells the two kinds apart.
                    ComboBox escalation = f.Choice("Escalation set (those of the Escalations sheet last)", p.Escalations.Concat(p.ImportedEscalationNames), p.EscName);
                    // Passing null makes Choice select the first year.
                    ComboBox year = f.Choice("Year of economics", p.PPPYears, null);
                    CheckBox metric = f.Add(null, new CheckBox { Text = "Metric units by default" });
                    if (!f.Ask()) return;
                    // An imported escalation brings its own country and year. For example, picking
                    // imported set "E" takes ImportedCountryDictionary["E"] and
                    // ImportedYearDictionary["E"] and ignores the Country and Year boxes.
                    p.SelectedEscalName = (string)escalation.SelectedItem;
                    p.ExistingGlobalEscal = !p.ImportedEscalationNames.Contains(p.SelectedEscalName);
                    p.SelectedCountryName = p.ExistingGlobalEscal ? (string)country.SelectedItem : p.ImportedCountryDictionary[p.SelectedEscalName];
                    p.SelectedPPPYear = p.ExistingGlobalEscal ? (string)year.SelectedItem : p.ImportedYearDictionary[p.SelectedEscalName];
                    p.isMetricDefault = metric.Checked;
                    // Only an OK click clears IsCanceled. Returning early on Cancel keeps whatever
                    // value the view model started with.
                    p.IsCanceled = false;
                }
            };
            vm.LookupCalcValuesEvent += (s, d) =>
            {
                using (var f = new TpXlDialog("Lookup"))
                {
                    f.Note(d.VM.CalcName + ": " + d.VM.InputName + " (" + d.VM.LookupName + ")" + Environment.NewLine + d.VM.Description);
                    ComboBox value = f.Choice("Value", d.VM.Values, d.VM.CurrentValue);
                    if (!f.Ask()) return;
                    // The chosen value is handed back before IsCanceled(false), and both happen
                    // only on OK.
                    d.VM.InputSelected((string)value.SelectedItem);
                    d.VM.IsCanceled(false);
                }
            };
            vm.ReportsEvent += (s, d) =>
            {
                using (var f = new TpXlDialog("Favorite Report"))
                {
                    TextBox name = f.Add("Favorite report of the cost object on row " + d.VM.Row, new TextBox());
                    if (!f.Ask()) return;
                    // The typed name serves as both the favorite report's name and the new sheet's
                    // name.
                    object[,] data = d.VM.CreateReportSheet(name.Text, d.VM.Row);
                    // Worksheets.Add inserts the sheet before the active one and makes it active.
                    Worksheet sheet = Application.ActiveWorkbook.Worksheets.Add();
                    sheet.Name = name.Text;
                    // The target range is sized from the array's two lengths, so the whole block
                    // is written in one Value2 assignment. A 3×4 array, for example, fills A1:D3.
                    sheet.Range[sheet.Cells[1, 1], sheet.Cells[data.GetLength(0), data.GetLength(1)]].Value2 = data;
                }
            };
            vm.HelpFormEvent += (s, d) =>
            {
                using (var f = new TpXlDialog("TruePlanningXL Help"))
                {
                    // The help text is built from the live ribbon, one line per group. A menu is
                    // shown with its items in brackets, for example "Results: Findings, Input
                    // Diff, Pivot Data, MC Optimizer (Setup MC Optimizer, Detailed MC Results),
                    // Help (Help, About)".
                    f.Add("The jobs of the TruePlanning tab", new TextBox { Multiline = true, ReadOnly = true, Text = string.Join(Environment.NewLine,
                        Globals.Ribbons.TpXlRibbon.tab_TruePlanning.Groups.Select(g => g.Label + ": " + string.Join(", ", g.Items.Select(i => i is RibbonMenu m ? m.Label + " (" + string.Join(", ", m.Items.Select(mi => mi.Label)) + ")" : i.Label)))) }, 200);
                    // The dialog only shows text, so the result of Ask is ignored.
                    f.Ask();
                }
            };
            vm.SetMenuStatusEvent += (s, d) => SetMenuStatus(d.Msg);
        }

        /// <summary>
        /// Shows the view model's status on the ribbon: the project in the Project group's label,
        /// whether the sheets match the project on Calculate's tip and whether the project matches
        /// its file on Save's.
        /// </summary>
        private static void SetMenuStatus(string msg)
        {
            // A status message is routed by its prefix, and only the text after the prefix is
            // shown. "ExcelProject" + X gives Calculate the tip "Sheets against project: X", and
            // "ProjectFile" + X gives Save the tip "Project against file: X". Any other message is
            // taken as a project path, and its file name goes into the Project group's label.
            TpXlRibbon ribbon = Globals.Ribbons.TpXlRibbon;
            if (msg.StartsWith("ExcelProject")) ribbon.btn_Calc.ScreenTip = "Sheets against project: " + msg.Substring("ExcelProject".Length);
            else if (msg.StartsWith("ProjectFile")) ribbon.btn_Save.ScreenTip = "Project against file: " + msg.Substring("ProjectFile".Length);
            else ribbon.grp_Project.Label = "Project: " + Path.GetFileName(msg);
        }
    }
}
