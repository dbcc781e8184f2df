// Example program that does Excel's part for the TruePlanningXL add-in: it loads the add-in through
// the host stand-in and, on a blank workbook, selects an input and a metric, which makes the Cost
// Objects sheet, fills its rows and creates the TruePlanning project through the add-in's
// automation object, then changes the wheel's weight as a user would and clicks Calculate and Save
// on the ribbon, printing the sheet after each step.
//   TruePlanningXLExample.exe <new project.tpprj>
using System;
using System.IO;
using Microsoft.Office.Interop.Excel;
using Microsoft.Office.Tools.Excel;
using TruePlanningXLAddin;

namespace TruePlanningXLExample
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length != 1)
            {
                Console.Error.WriteLine("usage: TruePlanningXLExample.exe <new project.tpprj>");
                return 1;
            }
            string file = Path.GetFullPath(args[0]);
            using (var host = new ExcelAddInHost(typeof(ThisAddIn)))
            {
                Workbook wb = host.NewWorkbook();
                var api = (ITPXLApi)host.AutomationObject;
                api.LaunchInputMetricSelector();
                api.SelectInputsMetrics_RemoveAllColumns();
                api.SelectInputsMetrics_AddColumn();
                api.SelectInputsMetrics_SetColumnData("Input~!~Weight", "PBS");
                api.SelectInputsMetrics_AddColumn();
                api.SelectInputsMetrics_SetColumnData("Metric~!~Estimated Cost", "PBS");
                api.SelectInputsMetrics_OK();
                Report(api, "Made by Select Inputs/Metrics");

                ((Worksheet)wb.Worksheets["Cost Objects"]).Activate();
                host.ChangeCells("A2:D4", new object[,]
                {
                    { 0, "Rover", "System Folder", null },
                    { 1, "Chassis", "Assembly", null },
                    { 2, "Wheel", "Hardware Component", 40.0 },
                });

                api.CreateProject("United States", "United States Escalation Table (2015)", "2015", file);
                string message = api.GetAPIMessage();
                Report(api, "Created " + api.GetCurrentProject() + " " + message);

                host.ChangeCells("D4", 120.0);
                Console.WriteLine("Wheel weight set to 120; sheets changed since calculation: " + api.GetCalculatedFlag());
                host.ClickButton("btn_Calc");
                Report(api, "After Calculate on the ribbon");
                host.ClickButton("btn_Save");
                Console.WriteLine("Saved; project has unsaved changes: " + api.GetProjectSavedFlag());
                host.CloseWorkbook(wb);
                Console.WriteLine("Closed; open project: '" + api.GetCurrentProject() + "'");
            }
            return 0;
        }

        private static void Report(ITPXLApi api, string title)
        {
            Console.WriteLine(title);
            object[,] sheet = api.GetSheetData("Cost Objects");
            for (int r = 0; r < sheet.GetLength(0); r++)
            {
                string line = "";
                for (int c = 0; c < sheet.GetLength(1); c++)
                {
                    line += (c > 0 ? "\t" : "  ") + sheet[r, c];
                }
                Console.WriteLine(line);
            }
        }
    }
}
