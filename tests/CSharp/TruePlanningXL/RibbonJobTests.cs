/*
 * Clicks ribbon buttons on an open workbook much as a user would, then checks the sheets and the
 * saved project file. Each dialog answer is queued with DialogTests.Answer before the click that
 * opens the dialog, so the dialog is handled when it appears. MakeProject exports the Lander
 * project, and Read opens a file with a fresh application so values come from disk rather than
 * from the add-in's session. Changes reach the file only after Calculate and Save (or Save As or
 * Create) have been clicked.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
using TruePlanningXLAddin;
using Xunit;
using TP = TruePlanningApi_16_2;

namespace Program.Tests.TruePlanningXL
{
    /// <summary>
    /// Ribbon jobs that change the project or the sheets, clicked and answered as a user would,
    /// checked by reading the project file and the sheets back.
    /// </summary>
    [Collection("TruePlanningXL add-in")]
    public class RibbonJobTests : OpenWorkbookTests
    {
        /// <summary>
        /// A project "Lander": assembly "Deck" holding hardware "Leg" (weight 30, produced 2, 4
        /// and 6 a year) and "Engine" (weight 50).
        /// </summary>
        string MakeProject()
        {
            TP.Application app = new TP.Application();
            TP.Project p = app.NewProject("Lander", null, null, Type.Missing, 0);
            // The cost object order is root 0, Deck 1, Leg 2, Engine 3. In the Cost Objects sheet
            // array, Leg is therefore row 3, which is Excel row 4.
            TP.CostObject deck = p.CostObjects[0].New(app.CostObjectDefinitions.ItemByName("Assembly"), "Deck", TP.InsertAs.Child);
            TP.CostObject leg = deck.New(app.CostObjectDefinitions.ItemByName("Hardware Component"), "Leg", TP.InsertAs.Child);
            leg.Inputs.ItemByName("Weight").Value = 30.0;
            // One value per year gives the project three years, which later become the three year
            // columns of the temporal sheet.
            leg.Inputs.ItemByName("Production Quantity").Value = new[] { 2.0, 4.0, 6.0 };
            deck.New(app.CostObjectDefinitions.ItemByName("Hardware Component"), "Engine", TP.InsertAs.Child).Inputs.ItemByName("Weight").Value = 50.0;
            p.Export("Lander", Dir);
            return Path.Combine(Dir, "Lander.tpprj");
        }

        /// <summary>
        /// Uses a new application each time, so the project is read back from the file alone.
        /// </summary>
        static TP.Project Read(string file) => new TP.Application().OpenProject(file, Type.Missing, Type.Missing);

        /// <summary>
        /// Finds the first cost object with that name; First throws if no cost object has it.
        /// </summary>
        static object Value(TP.Project p, string costObject, string input) =>
            p.CostObjects.Cast<TP.CostObject>().First(c => c.Name == costObject).Inputs.ItemByName(input).Value;

        static List<object> Row(object[,] sheet, int row) => Enumerable.Range(0, sheet.GetLength(1)).Select(c => sheet[row, c]).ToList();

        void Select(params string[] columns)
        {
            // The answer is queued before the click, so the selector dialog opens with these
            // columns checked.
            DialogTests.Answer(f => DialogTests.Check(f, columns));
            Assert.True(Host.ClickButton("btn_SelInpMet"));
        }

        /// <summary>Types the file's path into the file dialog and clicks Save.</summary>
        static void SaveFileAs(string file) => DialogTests.Answer(f =>
        {
            // The file name box is found as the only empty combo box, filled with the path, and
            // then Save is clicked in the dialog titled Save As.
            f.Controls.OfType<ComboBox>().First(c => c.Text == "").Text = file;
            f.Controls.OfType<Button>().First(b => b.Text == "Save").PerformClick();
        }, "Save As");

        /// <summary>
        /// Names the first sheet Cost Objects with one system folder, adds an Escalations sheet
        /// holding two sets (name, country, year of economics), and selects Estimated Cost.
        /// </summary>
        void CostObjectsAndEscalations(string system, object[] firstSet, object[] secondSet)
        {
            Workbook wb = Host.Application.ActiveWorkbook;
            ((Worksheet)wb.Worksheets[1]).Name = "Cost Objects";
            Host.ChangeCells("A1:C2", new object[,] { { "Level", "Name", "Cost Object Type" }, { 0, system, "System Folder" } });
            Worksheet escalations = (Worksheet)wb.Worksheets.Add();
            escalations.Name = "Escalations";
            escalations.Activate();
            // Row 1 holds the sheet's title, row 2 the column names, and rows 3 and 4 the two
            // escalation sets.
            Host.ChangeCells("A1:C4", new object[,] { { "Escalations", null, null }, { "Name", "Country", "Year of Economics" },
                { firstSet[0], firstSet[1], firstSet[2] }, { secondSet[0], secondSet[1], secondSet[2] } });
            Select("Metric~!~Estimated Cost");
        }

        [Fact]
        public void SaveAsWritesTheChangesToTheNewFileOnly()
        {
            string file = MakeProject(), copy = Path.Combine(Dir, "Lander 2.tpprj");
            Select("Input~!~Weight");
            Api.OpenProject(file, false, null, null);
            // D4 is Leg's Weight (Excel row 4, fourth column), which changes from 30 to 35.
            Host.ChangeCells("D4", 35.0);
            Host.ClickButton("btn_Calc");
            SaveFileAs(copy);

            Assert.True(Host.ClickButton("btn_SaveAs"));

            // After Save As the add-in works on the copy, so the original file keeps 30 while the
            // copy holds 35.
            Assert.Equal(copy, Api.GetCurrentProject());
            Assert.Equal(30.0, Value(Read(file), "Leg", "Weight"));
            Assert.Equal(35.0, Value(Read(copy), "Leg", "Weight"));
        }

        [Fact]
        public void RunCalculatorsSetsTheNamedCostObjectsAndShowsThemOnTheSheet()
        {
            string file = MakeProject();
            Api.LaunchCalculatorSelector();
            Api.SelectCalculators_SelectForAdd("Hardware Component.Weight.Weight Calculator");
            Api.SelectCalculators_Add();
            Api.SelectCalculators_OK();
            Select("Input~!~Weight");
            Api.OpenProject(file, false, null, null);
            ((Worksheet)Host.Application.ActiveWorkbook.Worksheets["Weight Calculator"]).Activate();
            // Calculator row 3 names Leg with 4 and 5, from which Leg's Weight becomes 4 × 5 = 20.
            Host.ChangeCells("A3:C3", new object[,] { { "Leg", 4.0, 5.0 } });

            Assert.True(Host.ClickButton("btn_RunCalc"));

            // Array row 3, column 3 is Leg's Weight on the Cost Objects sheet.
            Assert.Equal(20.0, Api.GetSheetData("Cost Objects")[3, 3]);
            Host.ClickButton("btn_Calc");
            Host.ClickButton("btn_Save");
            TP.Project saved = Read(file);
            Assert.Equal(20.0, Value(saved, "Leg", "Weight"));
            // Engine has no calculator row, so it keeps its weight of 50.
            Assert.Equal(50.0, Value(saved, "Engine", "Weight"));
        }

        [Fact]
        public void TemporalSheetShowsTheYearsOfTheProjectAndTakesTheirChanges()
        {
            string file = MakeProject();
            // Temporal inputs are chosen through their own dialog, and Production Quantity is the
            // only one checked.
            DialogTests.Answer(f => DialogTests.Check(f, "Temporal~!~Input~!~Production Quantity"));
            Host.ClickButton("btn_SelTemporals");
            Select("Input~!~Weight");
            Api.OpenProject(file, false, null, null);

            object[,] sheet = Api.GetSheetData("Temporal Cost Object");
            Assert.Equal(new object[] { "Row", "Name", "Input", "Year 1", "Year 2", "Year 3" }, Row(sheet, 0));
            Assert.Equal(new object[] { 3.0, "Leg", "Production Quantity", 2.0, 4.0, 6.0 }, Row(sheet, 1));
            // Engine has no production quantity set in MakeProject, yet it still gets a row, Excel
            // row 3.
            Assert.Equal("Engine", sheet[2, 1]);
            ((Worksheet)Host.Application.ActiveWorkbook.Worksheets["Temporal Cost Object"]).Activate();
            // D3:E3 are Years 1 and 2 of Engine's row, so after saving, Engine's Production
            // Quantity holds the two values 1 and 3.
            Host.ChangeCells("D3:E3", new object[,] { { 1.0, 3.0 } });
            Host.ClickButton("btn_Calc");
            Host.ClickButton("btn_Save");

            Assert.Equal(new object[] { 1.0, 3.0 }, (object[])Value(Read(file), "Engine", "Production Quantity"));
        }

        [Fact]
        public void CreateTakesTheEscalationSetOfTheEscalationsSheet()
        {
            string file = Path.Combine(Dir, "Lander.tpprj");
            CostObjectsAndEscalations("Lander", new object[] { "Lander Rates", "United Kingdom", 2014.0 }, new object[] { "Probe Rates", "United States", 2016.0 });
            SaveFileAs(file);
            // In the Create Project dialog, the second combo box of the first control picks the
            // escalation set by name.
            DialogTests.Answer(f => f.Controls[0].Controls.OfType<ComboBox>().ElementAt(1).SelectedItem = "Lander Rates", "Create Project");

            Assert.True(Host.ClickButton("btn_Create"));

            Assert.Equal(file, Api.GetCurrentProject());
            TP.Escalation escalation = Read(file).Escalations[0];
            // The year comes back as the integer 2014, although the sheet held the double 2014.0.
            Assert.Equal(new object[] { "Lander Rates", "United Kingdom", 2014 }, new object[] { escalation.Name, escalation.Country.Name, escalation.YearOfEconomics });
        }

        /// <summary>A blank cell of the Escalations sheet (a set whose year is not filled in yet) is read as empty.</summary>
        [Fact]
        public void CreateReadsAnEscalationsSheetWithABlankCell()
        {
            string file = Path.Combine(Dir, "Probe.tpprj");
            // The first set has no year, and its cell is left empty. The dialog then picks the
            // second set, which is complete.
            CostObjectsAndEscalations("Probe", new object[] { "Rover Rates", "United States", null }, new object[] { "Probe Rates", "United Kingdom", 2015.0 });
            DialogTests.Answer(f => f.Controls[0].Controls.OfType<ComboBox>().ElementAt(1).SelectedItem = "Probe Rates", "Create Project");

            Api.CreateProject(null, null, null, file);

            Assert.Equal("", Api.GetAPIMessage());
            Assert.Equal("Probe Rates", Read(file).Escalations[0].Name);
        }

        [Fact]
        public void ChosenColumnsJoinTheCostObjectsSheetKeepingItsData()
        {
            Workbook wb = Host.Application.ActiveWorkbook;
            ((Worksheet)wb.Worksheets[1]).Name = "Cost Objects";
            // Leg is given a Weight of 45 in D3, and the Quantity and Manufacturing Complexity
            // columns do not exist yet.
            Host.ChangeCells("A1:D3", new object[,] { { "Level", "Name", "Cost Object Type", "Weight" }, { 0, "Lander", "System Folder", null }, { 1, "Leg", "Hardware Component", 45.0 } });
            Select("Input~!~Weight", "Input~!~Quantity", "Input~!~Manufacturing Complexity");
            Api.CreateProject("United States", "United States Escalation Table (2015)", "2015", Path.Combine(Dir, "Lander.tpprj"));
            // D3 is changed to 55 after the project is created and is never saved, so the file
            // keeps 45.
            Host.ChangeCells("D3", 55.0);

            Select("Metric~!~Estimated Cost");
            Assert.True(Host.ClickButton("btn_MCOptimizer"));

            object[,] sheet = Api.GetSheetData("Cost Objects");
            // Weight keeps its place, the newly chosen inputs follow it, and then come Estimated
            // Cost and the MC columns.
            Assert.Equal(new object[] { "Level", "Name", "Cost Object Type", "Weight", "Manufacturing Complexity", "Quantity", "Estimated Cost", "MC Mean" }, Row(sheet, 0).Take(8));
            // Leg's row keeps the unsaved 55, while the new columns are filled from the project
            // with 5 and 1.
            Assert.Equal(new object[] { 55.0, 5.0, 1.0 }, Row(sheet, 2).Skip(3).Take(3));
            Assert.True((double)sheet[2, 6] > 0 && (double)sheet[2, 7] > 0);
            Assert.Equal(45.0, Value(Read(Path.Combine(Dir, "Lander.tpprj")), "Leg", "Weight"));
        }
    }
}
