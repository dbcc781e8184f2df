/*
 * Drives MainWindowViewModel and MapperViewModel against a map that SavedMap builds. SavedMap
 * opens the engine tests' project in a fresh temp folder, records one labour drop at 80 percent,
 * stores the mapping as saved.tpmap and closes the project again. Each test then opens that file
 * through the view-model and checks the title, the menu commands, the trees and the state of the
 * shared TPProject.Instance. Errors are caught through DisplayMsgEvent rather than dialogs. Every
 * test instance gets its own folder, which Dispose deletes. The xUnit collection "EMViewer" keeps
 * these tests from running in parallel with others in that collection, which matters because they
 * all go through the one TPProject.Instance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using EMViewerLib.Domain;
using EMViewerViewModel.ViewModel;
using LaunchPadUtility;
using Xunit;
using static EMViewerViewModel.ViewModel.CommandControl;

namespace Program.Tests.EMViewer
{
    /// <summary>
    /// The main window's and the mapper's view-models on a .tpmap the engine tests' project is
    /// saved to. They start behind the licence check (TruePlanning taken as installed).
    /// </summary>
    [Collection("EMViewer")]
    public class EMViewerViewModelTests : IDisposable
    {
        /// <summary>
        /// Unique to each test instance (a GUID without hyphens) and ends with a directory
        /// separator; every map, CSV and script the tests write goes here.
        /// </summary>
        private readonly string dir;

        public EMViewerViewModelTests()
        {
            dir = Path.Combine(Path.GetTempPath(), "emvm" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
            Directory.CreateDirectory(dir);
        }

        /// <summary>
        /// Deletes recursively, so the saved maps, CSVs and shell scripts written by the tests go
        /// with the folder.
        /// </summary>
        public void Dispose() { Directory.Delete(dir, true); }

        /// <summary>
        /// Leaves the project both closed and marked not open, so the view-model has to load
        /// everything from the stored .tpmap and not from the project still in memory.
        /// </summary>
        private string SavedMap()
        {
            TPProject p = EMViewerEngineTests.OpenProject(dir);
            p.RecordResourceDrop(EMViewerEngineTests.LaborA, p.GetWBSItemGuid("1.1 Design, phase 1"), 80, 80, false, 0);
            string map = Path.Combine(dir, "saved.tpmap");
            p.StoreMappingXml(map);
            p.CloseProject();
            p.SetProjectOpen(false);
            return map;
        }

        /// <summary>
        /// Depth-first pre-order walk: the item itself, then each child's whole subtree in turn; it
        /// recurses once per tree level.
        /// </summary>
        private static IEnumerable<TreeViewItemViewModel> All(TreeViewItemViewModel item)
        {
            yield return item;
            foreach (var c in item.Children)
                foreach (var d in All(c)) yield return d;
        }

        [Fact]
        public void OpeningAMapShowsTheTreesAndEnablesTheMenu()
        {
            string map = SavedMap();
            MainWindowViewModel vm = new MainWindowViewModel(dir, new LaunchInfo(), new List<ExternalProduct>(), true);
            // Before any map is loaded, the menu offers Open but not Close.
            Assert.Contains(Commands.OpenTPMap, vm.GetMenu());
            Assert.DoesNotContain(Commands.CloseTPMap, vm.GetMenu());

            vm.OpenTPMap(map);
            Assert.Equal("EMViewer - saved.tpmap", vm.Title);
            Assert.Contains(Commands.CloseTPMap, vm.GetMenu());
            Assert.Contains(Commands.ExportToExcel, vm.GetMenu());
            // Searches every depth of the PBS tree, not just its top level, for the cost object
            // "Hardware B".
            Assert.Contains(All(vm.PbsTree), t => t is TPCostObjectViewModel && ((TPCostObjectViewModel)t).Name == "Hardware B");
            Assert.Empty(vm.GcoTree.Children); // a map opened on its own has no global cost objects
            // The 80 percent labour that SavedMap recorded survives the store and the reopen.
            Assert.Equal(80, TPProject.Instance.GetPBSRes(EMViewerEngineTests.LaborA).AssignmentElements.Values.Single().PercentLabor);

            vm.CloseTPMap();
            Assert.DoesNotContain(Commands.CloseTPMap, vm.GetMenu());
            Assert.False(TPProject.Instance.IsProjectOpen());

            // A missing file is reported through DisplayMsgEvent with its name, rather than
            // thrown.
            string missing = null;
            vm.DisplayMsgEvent += (s, e) => missing = e.Msg;
            vm.OpenTPMap(Path.Combine(dir, "none.tpmap"));
            Assert.Contains("none.tpmap", missing);
        }

        [Fact]
        public void FailedWbsImportsAndProductRunsAreShownAndTheMapStaysOpen()
        {
            MainWindowViewModel vm = new MainWindowViewModel(dir, new LaunchInfo(), new List<ExternalProduct>(), true);
            vm.OpenTPMap(SavedMap());
            List<string> shown = new List<string>();
            vm.DisplayMsgEvent += (s, e) => shown.Add(e.Msg);
            string bad = Path.Combine(dir, "bad.csv");
            File.WriteAllLines(bad, new[] { "1,Air Vehicle", "1.1,Design,phase 1" });
            // ExePath names a program not in the folder, so both the import and the export through
            // this product fail.
            ExternalProduct absent = new ExternalProduct { Name = "TPGen", DefaultName = "TPGen", ExePath = "absent.exe", Extension = "tpg" };

            vm.ImportWbs(bad, false);
            vm.ImportWbs(Path.Combine(dir, "none.csv"), false);
            vm.ImportFromProduct(absent, Path.Combine(dir, "in.tpg"));
            vm.ExportToProduct(absent, Path.Combine(dir, "out.tpg"));

            // Four failing calls give four messages, in call order: the malformed CSV, the missing
            // CSV, then the two product runs.
            Assert.Equal(4, shown.Count);
            Assert.EndsWith("WBS CSV file malformed at line: 2", shown[0]);
            Assert.Contains("none.csv", shown[1]);
            Assert.All(shown.Skip(2), m => Assert.StartsWith("Cannot", m));
            // None of the four failures closes the map.
            Assert.True(TPProject.Instance.IsProjectOpen());
        }

        [Fact]
        public void DroppingAResourceAsksForThePercentageAndRecordsIt()
        {
            string map = SavedMap();
            MainWindowViewModel vm = new MainWindowViewModel(dir, new LaunchInfo(), new List<ExternalProduct>(), true);
            vm.OpenTPMap(map);
            MapperViewModel mapper = new MapperViewModel(vm);
            System.Data.DataTable asked = null;
            mapper.LaunchDetailedResPercentDlgEvent += (s, e) => asked = e.Msg;

            TPResourceViewModel parts = All(vm.PbsTree).OfType<TPResourceViewModel>().First(r => r.Id == EMViewerEngineTests.PartsB);
            Guid build = TPProject.Instance.GetWBSItemGuid("2.2 Build");
            // Drop records nothing yet: it raises the percentage dialog event with a DataTable and
            // waits for CompleteDrop.
            mapper.Drop(parts, build);
            Assert.NotNull(asked);
            Assert.True(TPProject.Instance.GetPBSRes(EMViewerEngineTests.PartsB).AssignmentElements.Count == 0);

            // CompleteDrop stores the assignment under the "2.2 Build" GUID. It also marks the
            // view-model dirty, which appends "*" to the title.
            mapper.CompleteDrop(30, 30, false, 0, false);
            Assert.Equal(30, TPProject.Instance.GetPBSRes(EMViewerEngineTests.PartsB).AssignmentElements[build].PercentNonLabor);
            Assert.True(vm.IsDirty());
            Assert.EndsWith("*", vm.Title);
        }

        [Fact]
        public void ProductImportAndExportGoThroughTheProductsProgramsAndProjectsStayBehindTheLicence()
        {
            string map = SavedMap();
            // the product's program: copies the saved map (PBS, WBS, mapping) over the map it is given
            string program = Path.Combine(dir, "product.sh");
            // The script copies saved.tpmap over its first argument. chmod gives it the execute
            // bit, which Process.Start needs to run a script on Unix.
            File.WriteAllText(program, "#!/bin/sh\ncp '" + map + "' \"$1\"\n");
            System.Diagnostics.Process.Start("chmod", "+x " + program).WaitForExit();

            MainWindowViewModel vm = new MainWindowViewModel(dir, new LaunchInfo(), new List<ExternalProduct>(), true);
            string shown = null;
            vm.DisplayMsgEvent += (s, e) => shown = e.Msg;
            vm.OpenTruePlanningProject(new TPProjectDetails { Name = "P", FileName = Path.Combine(dir, "p.tpp") });
            // Without a licensed TruePlanning, opening a project only shows this message.
            Assert.Equal("No licensed TruePlanning version was found.", shown);

            // behind the licence check: the project's PBS without WBS, then the product's answer
            TPProject p = EMViewerEngineTests.OpenProject(dir);
            // With the mappings cleared, the 80 percent assignment checked below can only have
            // come from the product's file.
            p.ClearExistingMappings();
            vm.ImportFromProduct(new ExternalProduct { Name = "TPGen", DefaultName = "TPGen", ExePath = "product.sh", Extension = "tpg" }, Path.Combine(dir, "in.tpg"));
            Assert.Equal(new[] { "Air Vehicle", "Ground Station" }, p.WbsTree.GetChildren().Select(w => w.Name));
            Assert.Equal(80, p.GetPBSRes(EMViewerEngineTests.LaborA).AssignmentElements.Values.Single().PercentLabor);
            Assert.Contains(Commands.ExportToExcel, vm.GetMenu());

            // export: the map goes to a temporary .tpmap that the product's packager is run on
            string packager = Path.Combine(dir, "packager.sh");
            string packaged = Path.Combine(dir, "packaged.tpmap");
            // The packager copies its first argument, the temporary .tpmap, to packaged.tpmap so
            // the test can read what the export produced.
            File.WriteAllText(packager, "#!/bin/sh\ncp \"$1\" '" + packaged + "'\n");
            System.Diagnostics.Process.Start("chmod", "+x " + packager).WaitForExit();
            vm.ExportToProduct(new ExternalProduct { Name = "TPQDV", DefaultName = "QDV", ExePath = "packager.sh", Extension = "qdv" }, Path.Combine(dir, "out.qdv"));
            string name;
            Guid id;
            EMViewerLib.BL.XmlHandlerFactory.GetXmlHandler(packaged, null).GetProjectNameandId(out name, out id, packaged);
            // The packaged map carries the product's Name ("TPQDV"), not its DefaultName ("QDV"),
            // as the project name.
            Assert.Equal("TPQDV", name);
            Assert.Contains("PercentLabor=\"80\"", File.ReadAllText(packaged));
        }
    }
}
