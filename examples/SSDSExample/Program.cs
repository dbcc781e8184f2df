// Example: does Excel's part for the SSDS add-in (006). It loads the add-in through the host
// stand-in, makes a hardware SSDS workbook and a mapping-rule file, clicks Create Project
// (Hardware), then makes a workbook of two software SSDS sheets and clicks Create Project
// (Software), answering each dialog as a user would and printing what it says:
//   SSDSExample.exe [folder]
// The jobs make TruePlanning through COM from its CLSID, which Mono cannot do; past that line each
// job runs on in the TruePlanning stand-in (SsdsJobs.MakeProject), and the example prints what
// the .tpprj file holds.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
using SSDSAddIn;
using Form = System.Windows.Forms.Form;

namespace SSDSExample
{
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            string folder = args.Length > 0 ? Path.GetFullPath(args[0]) : Path.Combine(Path.GetTempPath(), "SSDSExample");
            Directory.CreateDirectory(folder);
            using (ExcelAddInHost host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                string mapping = SsdsJobs.MakeMappingFile(host, Path.Combine(folder, "Mapping.xlsx"));
                Workbook hardware = SsdsJobs.MakeHardwareWorkbook(host, Path.Combine(folder, "Radar.xlsx"));
                Run(host, "btnCreateProject", mapping, Path.Combine(folder, "Radar.tpprj"), () => SsdsJobs.MakeProject(host, false, Path.Combine(folder, "Radar.tpprj")));
                host.CloseWorkbook(hardware);

                SsdsJobs.MakeSoftwareWorkbook(host, Path.Combine(folder, "Software.xlsx"));
                Run(host, "btnCreateProjectSoftware", null, Path.Combine(folder, "Software.tpprj"), () => SsdsJobs.MakeProject(host, true, Path.Combine(folder, "Software.tpprj")));
            }
        }

        private static void Run(ExcelAddInHost host, string button, string mapping, string project, Action behindTheLine)
        {
            Console.WriteLine("== " + button);
            foreach (string dialog in SsdsJobs.AnsweringDialogs(() => host.ClickButton(button), mapping, project))
                Console.WriteLine("  dialog: " + dialog.Replace("\n", " | "));
            Console.WriteLine("  past that line:");
            foreach (string dialog in SsdsJobs.AnsweringDialogs(behindTheLine, mapping, project))
                Console.WriteLine("  dialog: " + dialog.Replace("\n", " | "));
            Console.WriteLine("  " + project + ":");
            Console.WriteLine(SsdsJobs.ProjectXml(project));
        }
    }

    /// <summary>
    /// SSDS workbooks, the user's answers to the jobs' dialogs, and the jobs' part past the line
    /// Mono cannot pass.
    /// </summary>
    public static class SsdsJobs
    {
        public static string MakeMappingFile(ExcelAddInHost host, string path)
        {
            Workbook book = host.NewWorkbook();
            Worksheet sheet = book.ActiveSheet;
            sheet.Name = "Mapping Rule";
            Fill(sheet, 1, 1, "WBS", "Description", "Operating Environment", "Function", "Equipment Type");
            Fill(sheet, 2, 1, "'01.1", "Antenna", "Airborne", "Antenna", "Mechanical");
            Fill(sheet, 3, 1, "'1.2.1", "Receiver board", "Airborne", "Receiver", "Electronic");
            book.SaveAs(path);
            host.CloseWorkbook(book);
            return path;
        }

        /// <summary>A hardware SSDS sheet: header cells and four units, WBS 1 to 1.2.1.</summary>
        public static Workbook MakeHardwareWorkbook(ExcelAddInHost host, string path)
        {
            Workbook book = host.NewWorkbook();
            Worksheet sheet = book.ActiveSheet;
            sheet.Name = "Radar";
            Fill(sheet, 2, 1, "PREPARER:", "J. Smith");
            sheet.Cells[2, 9].Value2 = "555-0100";
            sheet.Cells[2, 23].Value2 = "2024-05-01";
            Fill(sheet, 4, 1, "WBS NO:", "'1.2");
            sheet.Cells[4, 7].Value2 = "Radar subsystem";
            sheet.Cells[4, 23].Value2 = "Version 3";
            sheet.Cells[6, 2].Value2 = "UNIT DESCRIPTION";
            sheet.Cells[9, 23].Value2 = "HARDWARE UNITS";
            Fill(sheet, 10, 3, "BASIC", "% MGA", "PRED");
            //               WBS       DESC              WT    MGA  PRED NO/SYS WT/SYS E  TQ PQ F  S  R  UNIQ NEW SUB1 SUB2 NR REC TOT T1 COMMENTS        HW UNITS    UNIQUE     NEW       DEV PRO    TESTS
            Fill(sheet, 11, 1, "'1", "Radar");
            Fill(sheet, 12, 1, "'1.1", "Antenna", "12.5", "10", "", "2", "", "1", "2", "2", "5", "1", "0", "30", "40", "1.1", "", "", "", "", "", "Dish", "Two spares", "From 2019", "New feed", "Hard to build", "Range test");
            Fill(sheet, 13, 1, "'1.2", "Receiver", "8", "0");
            Fill(sheet, 14, 1, "'1.2.1", "Receiver board", "2", "5", "", "1", "", "1", "", "3", "", "", "", "50", "20", "0.9");
            book.SaveAs(path);
            return book;
        }

        /// <summary>Two software SSDS sheets and one sheet of notes.</summary>
        public static Workbook MakeSoftwareWorkbook(ExcelAddInHost host, string path)
        {
            Workbook book = host.NewWorkbook();
            Worksheet notes = book.ActiveSheet;
            notes.Name = "Notes";
            notes.Cells[1, 1].Value2 = "Sizes from the May baseline.";
            SoftwareSheet(book.Worksheets.Add(After: notes), "Flight SW", "A. Jones",
                new[] { "'1.1", "FSW-1", "Guidance", "1000", "C++", "800", "100", "50", "400", "100", "20", "30", "40", "900", "18", "New", "Acme", "25", "Beta Corp", "", "", "Reused from Lot 1" });
            SoftwareSheet(book.Worksheets.Add(After: book.Worksheets[2]), "Ground SW", "B. Brown",
                new[] { "'2.1", "GSW-1", "Telemetry", "500", "Ada and Java", "500", "", "", "", "", "", "", "", "500", "12", "New", "Acme", "", "", "", "", "" });
            book.SaveAs(path);
            return book;
        }

        private static void SoftwareSheet(Worksheet sheet, string name, string preparer, string[] row)
        {
            sheet.Name = name;
            Fill(sheet, 2, 2, "Preparer:", preparer);
            Fill(sheet, 3, 3, "555-0111");
            Fill(sheet, 4, 3, preparer.Split(' ')[1].ToLower() + "@acme.example");
            Fill(sheet, 5, 2, "Company:", "Acme");
            Fill(sheet, 6, 3, "2024-06-01");
            Fill(sheet, 7, 3, "Dayton");
            Fill(sheet, 2, 7, "BL-A");
            Fill(sheet, 8, 2, "Instructions:");
            Fill(sheet, 19, 2, "WBS");
            Fill(sheet, 19, 6, "LANGUAGE", "UNIQUE ");
            Fill(sheet, 19, 12, "%RD");
            Fill(sheet, 20, 4, "Description");
            Fill(sheet, 21, 2, row.Take(21).ToArray());
            sheet.Cells[21, 26].Value2 = row[21];
        }

        private static void Fill(Worksheet sheet, int row, int column, params string[] values)
        {
            for (int i = 0; i < values.Length; i++)
                if (values[i].Length > 0)
                    sheet.Cells[row, column + i].Value2 = values[i];
        }

        /// <summary>
        /// Runs the action, answering each dialog it opens as a user would: the mapping-rule file,
        /// OK to the indenture levels, the project file to save, OK to each message. Returns the
        /// dialogs' texts in order. A timer on this thread answers them (their modal loops keep it
        /// ticking).
        /// </summary>
        public static List<string> AnsweringDialogs(Action action, string mappingFile, string projectFile)
        {
            // Mono's file dialog falls back to the desktop folder when the one it used last is gone.
            Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory));
            List<string> seen = new List<string>();
            HashSet<Form> handled = new HashSet<Form>();
            int ticks = 0;
            using (Timer timer = new Timer { Interval = 200 })
            {
                timer.Tick += (s, e) =>
                {
                    if (++ticks > 100)   // a job that hangs is ended, so that its caller sees it
                    {
                        foreach (Form form in System.Windows.Forms.Application.OpenForms.Cast<Form>().ToList()) form.Close();
                        return;
                    }
                    Form dialog = System.Windows.Forms.Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Modal && f.Visible);
                    if (dialog == null || !handled.Add(dialog)) return;
                    seen.Add(dialog.Text + ": " + Painted(dialog));
                    dialog.BeginInvoke((Action)(() => Answer(dialog, dialog.Text.Contains("mapping rule") ? mappingFile : projectFile)));
                };
                timer.Start();
                action();
            }
            return seen;
        }

        private static void Answer(Form dialog, string file)
        {
            List<Control> controls = All(dialog).ToList();
            ComboBox fileName = controls.OfType<ComboBox>().FirstOrDefault(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle == ComboBoxStyle.DropDown);
            Button ok = controls.OfType<Button>().FirstOrDefault(b => b.Name == "btnOK" || b.Text == "Save" || b.Text == "Open" || b.Text == "OK");
            if (fileName != null)
                fileName.Text = file;
            if (ok != null)
                ok.PerformClick();
            if (!dialog.IsDisposed && dialog.Visible)
                dialog.Close();
        }

        private static IEnumerable<Control> All(Control control)
        {
            return control.Controls.Cast<Control>().SelectMany(c => new[] { c }.Concat(All(c)));
        }

        // The texts of a dialog's controls; Mono's message box paints its message, kept in a field.
        private static string Painted(Control control)
        {
            IEnumerable<string> painted = control.GetType().GetFields(BindingFlags.Instance | BindingFlags.NonPublic)
                .Where(f => f.FieldType == typeof(string)).Select(f => (string)f.GetValue(control));
            return string.Join("\n", painted.Concat(control.Controls.Cast<Control>().Select(c => c.Text)).Where(t => !string.IsNullOrEmpty(t)));
        }

        /// <summary>
        /// The job past the line that makes TruePlanning from its CLSID: a new ETLManager reads the
        /// active workbook as the click did (the mapping rule now from its tagged tab, three
        /// indenture levels of Hardware Components under Assemblies), makes the TruePlanning 16.2
        /// application, loads the project step by step as the job does, and saves it.
        /// </summary>
        public static void MakeProject(ExcelAddInHost host, bool software, string path)
        {
            ETLManager manager = new ETLManager();
            Workbook book = host.Application.ActiveWorkbook;
            Worksheet active = book.ActiveSheet;
            string[] steps;
            if (software)
            {
                int row, rows;
                foreach (Worksheet sheet in book.Worksheets)
                {
                    if (!Utils.ValidDataSheetSoftware(sheet, out row, out rows)) continue;
                    Get<List<int>>(manager, "XLStartRowList").Add(row);
                    Get<List<int>>(manager, "XLNumRowsList").Add(rows);
                    Call(manager, "ExtractDataSoftware", sheet, row, rows);
                }
                steps = new[] { "TransformAndLoadInputsSoftware", "TransformAndLoadCalcInputsSoftware", "TransformAndLoadNotesSoftware" };
            }
            else
            {
                int row, rows;
                SortedDictionary<string, EquipTypeParms> map;
                Utils.ValidDataSheetHardware(active, out row, out rows);
                Set(manager, "XLStartRow", row);
                Set(manager, "XLNumRows", rows);
                Utils.ValidMappingTable(active, out map);
                typeof(ETLManager).GetField("eqMap", BindingFlags.Instance | BindingFlags.NonPublic).SetValue(manager, map);
                manager.SetIndentureLevelInfo(3, Constants.COTYPE_HARDWARECOMPONENT, Constants.COTYPE_ASSEMBLY);
                Call(manager, "ExtractData", active);
                steps = new[] { "TransformAndLoadInputs", "TransformAndLoadCalcInputs", "TransformAndLoadUncertainties", "TransformAndLoadProperties", "TransformAndLoadNotes" };
            }
            TruePlanningApi_16_2.Application tp = new TruePlanningApi_16_2.Application();
            Set(manager, "TPApp", tp);
            foreach (string step in steps)
            {
                if (!(bool)Call(manager, step))
                    throw new InvalidOperationException(step + " failed");
            }
            TruePlanningApi_16_2.Project project = Get<TruePlanningApi_16_2.Project>(manager, "TPProject");
            project.SaveAs(path);
            project.Close();
            tp.CloseApplication();
        }

        /// <summary>The project file's XML.</summary>
        public static string ProjectXml(string path)
        {
            using (Ionic.Zip.ZipFile zip = Ionic.Zip.ZipFile.Read(path))
            using (StreamReader reader = new StreamReader(zip["XmlProject.xml"].OpenReader()))
                return reader.ReadToEnd();
        }

        private static T Get<T>(object target, string property)
        {
            return (T)target.GetType().GetProperty(property, BindingFlags.Instance | BindingFlags.NonPublic).GetValue(target);
        }

        private static void Set(object target, string property, object value)
        {
            target.GetType().GetProperty(property, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(target, value);
        }

        private static object Call(object target, string method, params object[] args)
        {
            return target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(target, args);
        }
    }
}
