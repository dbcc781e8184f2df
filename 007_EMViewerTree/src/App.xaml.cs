using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using EMViewerLib.Domain;
using EMViewerViewModel.ViewModel;
using LaunchPadUtility;

namespace EMViewerTree
{
    /// <summary>
    /// The program's start: EMViewer.exe [file.tpmap]. The licence check decides whether the
    /// TruePlanning commands are offered; a map given on the command line is opened at once.
    /// </summary>
    public partial class App : Application
    {
        private void Application_Startup(object sender, StartupEventArgs e)
        {
            string appPath = AppDomain.CurrentDomain.BaseDirectory;
            TPProject.Instance.SetAppPath(appPath);
            bool tpInstalled = TPProject.Instance.IsTPLicensed();

            LaunchInfo li = new LaunchInfo();
            li.curLaunchMode = LaunchInfo.LaunchMode.CommandLine;
            li.CurExternalProduct.Name = "commandline";
            if (e.Args.Length > 0) li.LaunchFileName = e.Args[0];

            MainWindowViewModel vm = new MainWindowViewModel(appPath, li, ReadProducts(Path.Combine(appPath, "ExternalProducts.txt")), tpInstalled);
            MainWindow window = new MainWindow(vm);
            window.Show();
            if (li.LaunchFileName.Length > 0) vm.OpenTPMap(li.LaunchFileName);
        }

        /// <summary>
        /// The products the map can go to: one "Name,DefaultName,ExePath,Extension" a line.
        /// </summary>
        private static List<ExternalProduct> ReadProducts(string file)
        {
            if (!File.Exists(file)) return new List<ExternalProduct>();
            return File.ReadAllLines(file).Select(l => l.Split(',')).Where(p => p.Length == 4)
                .Select(p => new ExternalProduct { Name = p[0].Trim(), DefaultName = p[1].Trim(), ExePath = p[2].Trim(), Extension = p[3].Trim() }).ToList();
        }
    }
}
