// Example program around TrueViewer's MainViewModel. It does the part of the program's window,
// which is not among the parts: it answers IGuiEngine on the console, checks the licence, imports
// the project files of a folder, shows the file statistics and the projects a search finds, and
// builds a findings workbook of them.
//   TrueViewerExample.exe <folder of .tpprj/.tpprt files> <search words> [findings.xlsx]
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading;
using TrueViewerViewModels;
using TrueViewerViewModels.Interfaces;

namespace TrueViewerExample
{
    public class ConsoleGui : IGuiEngine
    {
        public readonly AutoResetEvent TaskDone = new AutoResetEvent(false);

        public void DisplayMsg(string msg) { Console.WriteLine(msg); }
        public void LogMsg(string msg) { Console.Error.WriteLine("log: " + msg); }
        public void SetStatusMsg(string msg) { Console.WriteLine("status: " + msg); }
        public void SetTaskComplete(bool complete, string msg) { Console.WriteLine(msg); TaskDone.Set(); }

        public void LaunchFileStats(DataTable stats)
        {
            foreach (DataRow row in stats.Rows)
            {
                Console.WriteLine("{0}\t{1}\t{2}", row["Version"], row["Extension"], row["Count"]);
            }
        }

        public void OpenProject(List<string> files, List<List<int>> highlightRows)
        {
            for (int i = 0; i < files.Count; i++)
            {
                Console.WriteLine("{0}: rows {1}", files[i], string.Join(", ", highlightRows[i]));
            }
        }
    }

    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.WriteLine("TrueViewerExample.exe <folder of project files> <search words> [findings.xlsx]");
                return 2;
            }
            ConsoleGui gui = new ConsoleGui();
            MainViewModel vm = new MainViewModel(gui);
            if (!vm.IsLicensed())
            {
                return 1;
            }

            vm.BulkImport(args[0]);
            gui.TaskDone.WaitOne();
            vm.FileDataDisplay();

            List<ProjectSelectionListItemViewModel> found = vm.SearchForFiles(args[1]) ?? new List<ProjectSelectionListItemViewModel>();
            foreach (ProjectSelectionListItemViewModel item in found)
            {
                Console.WriteLine("found: {0} {1}", item.ProjectName, item.Version);
                vm.FileSelectedInListBox(item.ProjectName);
                item.IsChecked = true;
            }
            if (args.Length > 2 && found.Count > 0)
            {
                vm.BuildFindingsFile(args[2], true);
                gui.TaskDone.WaitOne();
            }
            return 0;
        }
    }
}
